using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using RuntimeDataFile = PrinterAudit.PrinterAuditHelpers.RuntimeDataFile;

namespace PrinterAudit
{
    public sealed partial class PrinterAuditCollector : IDisposable
    {
        #region private Method

        private void RestorePageQueue(Dictionary<RuntimeDataFile, byte[]> encodedData)
        {
            if (encodedData != null)
            {
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.GetValue(759)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.GetValue(763)] != null)
                    {
                        Queue receivedQueue = null;

                        try
                        {
                            receivedQueue = PrinterAuditHelpers.DeserializeBytes<Queue>(encodedData[(RuntimeDataFile)EmbeddedData.GetValue(767)]);
                        }
                        catch (Exception)
                        {
                            throw new InvalidDataException(EncodedStrings.GetString2(1022));
                        }

                        if (receivedQueue != null)
                        {
                            if (receivedQueue.Count > EmbeddedData.GetValue(771))
                            {
                                MappingQueue = receivedQueue;

                                AliasTable = BuildOidTable();

                                Log.Log((LogLevel)EmbeddedData.GetValue(775), string.Format(EncodedStrings.GetString2(1089) + ((RuntimeDataFile)EmbeddedData.GetValue(779)).ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                            }
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.GetValue(783));
                    }
                }
            }
        }

        private void RestoreCountTable(Dictionary<RuntimeDataFile, byte[]> encodedData)
        {
            if (encodedData != null)
            {
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.GetValue(787)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.GetValue(791)] != null)
                    {
                        Hashtable receivedTable = null;

                        try
                        {
                            receivedTable = PrinterAuditHelpers.DeserializeBytes<Hashtable>(encodedData[(RuntimeDataFile)EmbeddedData.GetValue(795)]);
                        }
                        catch (Exception)
                        {
                            throw new InvalidDataException(EncodedStrings.GetString2(1148));
                        }

                        if (receivedTable != null)
                        {
                            if (receivedTable.Count > EmbeddedData.GetValue(799))
                            {
                                ResultTable = receivedTable;

                                Log.Log((LogLevel)EmbeddedData.GetValue(803), string.Format(EncodedStrings.GetString2(1089) + ((RuntimeDataFile)EmbeddedData.GetValue(807)).ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                            }
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.GetValue(811));
                    }
                }
            }
        }

        private void RestoreVersion(Dictionary<RuntimeDataFile, byte[]> encodedData)
        {
            if (encodedData != null)
            {
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.GetValue(815)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.GetValue(819)] != null)
                    {
                        string data = Encoding.Default.GetString(encodedData[(RuntimeDataFile)EmbeddedData.GetValue(823)]);
                        int jobCount = JobCount;
                        if (Int32.TryParse(data, out jobCount))
                        {
                            JobCount = jobCount;

                            Log.Log((LogLevel)EmbeddedData.GetValue(827), string.Format(EncodedStrings.GetString2(1089) + ((RuntimeDataFile)EmbeddedData.GetValue(831)).ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.GetValue(835));
                    }
                }
            }
        }

        private void RestoreRevision(Dictionary<RuntimeDataFile, byte[]> encodedData)
        {
            if (encodedData != null)
            {
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.GetValue(839)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.GetValue(843)] != null)
                    {
                        string data = Encoding.Default.GetString(encodedData[(RuntimeDataFile)EmbeddedData.GetValue(847)]);
                        int failures = maxFailures;
                        if (Int32.TryParse(data, out failures))
                        {
                            maxFailures = failures;

                            Log.Log((LogLevel)EmbeddedData.GetValue(851), string.Format(EncodedStrings.GetString2(1089) + ((RuntimeDataFile)EmbeddedData.GetValue(855)).ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.GetValue(859));
                    }
                }
            }
        }

        private void RestoreLimit(Dictionary<RuntimeDataFile, byte[]> encodedData)
        {
            if (encodedData != null)
            {
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.GetValue(863)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.GetValue(867)] != null)
                    {
                        string data = Encoding.Default.GetString(encodedData[(RuntimeDataFile)EmbeddedData.GetValue(871)]);
                        int limit = EmbeddedData.GetValue(875);
                        if (Int32.TryParse(data, out limit))
                        {
                            Limit = limit;

                            Log.Log((LogLevel)EmbeddedData.GetValue(879), string.Format(EncodedStrings.GetString2(1089) + ((RuntimeDataFile)EmbeddedData.GetValue(883)).ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.GetValue(887));
                    }
                }
            }
        }

        private void RestorePriority(Dictionary<RuntimeDataFile, byte[]> encodedData)
        {
            if (encodedData != null)
            {
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.GetValue(891)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.GetValue(895)] != null)
                    {
                        string data = Encoding.Default.GetString(encodedData[(RuntimeDataFile)EmbeddedData.GetValue(899)]);
                        int priority = EmbeddedData.GetValue(903);
                        if (Int32.TryParse(data, out priority))
                        {
                            Priority = priority;

                            Log.Log((LogLevel)EmbeddedData.GetValue(907), string.Format(EncodedStrings.GetString2(1089) + ((RuntimeDataFile)EmbeddedData.GetValue(911)).ToString() + EncodedStrings.GetString2(1219) + Priority.ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.GetValue(915));
                    }
                }
            }
        }
        #endregion
    }
}
