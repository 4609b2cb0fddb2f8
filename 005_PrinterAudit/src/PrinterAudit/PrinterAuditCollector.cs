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
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.ReadInt32(759)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(763)] != null)
                    {
                        Queue receivedQueue = null;

                        try
                        {
                            receivedQueue = PrinterAuditHelpers.DeserializeBytes<Queue>(encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(767)]);
                        }
                        catch (Exception)
                        {
                            throw new InvalidDataException(EncodedStrings.DecodeString(1022));
                        }

                        if (receivedQueue != null)
                        {
                            if (receivedQueue.Count > EmbeddedData.ReadInt32(771))
                            {
                                MappingQueue = receivedQueue;

                                AliasTable = BuildOidTable();

                                Log.Log((LogLevel)EmbeddedData.ReadInt32(775), string.Format(EncodedStrings.DecodeString(1089) + ((RuntimeDataFile)EmbeddedData.ReadInt32(779)).ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                            }
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.ReadInt32(783));
                    }
                }
            }
        }

        private void RestoreCountTable(Dictionary<RuntimeDataFile, byte[]> encodedData)
        {
            if (encodedData != null)
            {
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.ReadInt32(787)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(791)] != null)
                    {
                        Hashtable receivedTable = null;

                        try
                        {
                            receivedTable = PrinterAuditHelpers.DeserializeBytes<Hashtable>(encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(795)]);
                        }
                        catch (Exception)
                        {
                            throw new InvalidDataException(EncodedStrings.DecodeString(1148));
                        }

                        if (receivedTable != null)
                        {
                            if (receivedTable.Count > EmbeddedData.ReadInt32(799))
                            {
                                ResultTable = receivedTable;

                                Log.Log((LogLevel)EmbeddedData.ReadInt32(803), string.Format(EncodedStrings.DecodeString(1089) + ((RuntimeDataFile)EmbeddedData.ReadInt32(807)).ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                            }
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.ReadInt32(811));
                    }
                }
            }
        }

        private void RestoreVersion(Dictionary<RuntimeDataFile, byte[]> encodedData)
        {
            if (encodedData != null)
            {
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.ReadInt32(815)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(819)] != null)
                    {
                        string data = Encoding.Default.GetString(encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(823)]);
                        int jobCount = JobCount;
                        if (Int32.TryParse(data, out jobCount))
                        {
                            JobCount = jobCount;

                            Log.Log((LogLevel)EmbeddedData.ReadInt32(827), string.Format(EncodedStrings.DecodeString(1089) + ((RuntimeDataFile)EmbeddedData.ReadInt32(831)).ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.ReadInt32(835));
                    }
                }
            }
        }

        private void RestoreRevision(Dictionary<RuntimeDataFile, byte[]> encodedData)
        {
            if (encodedData != null)
            {
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.ReadInt32(839)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(843)] != null)
                    {
                        string data = Encoding.Default.GetString(encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(847)]);
                        int failures = maxFailures;
                        if (Int32.TryParse(data, out failures))
                        {
                            maxFailures = failures;

                            Log.Log((LogLevel)EmbeddedData.ReadInt32(851), string.Format(EncodedStrings.DecodeString(1089) + ((RuntimeDataFile)EmbeddedData.ReadInt32(855)).ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.ReadInt32(859));
                    }
                }
            }
        }

        private void RestoreLimit(Dictionary<RuntimeDataFile, byte[]> encodedData)
        {
            if (encodedData != null)
            {
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.ReadInt32(863)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(867)] != null)
                    {
                        string data = Encoding.Default.GetString(encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(871)]);
                        int limit = EmbeddedData.ReadInt32(875);
                        if (Int32.TryParse(data, out limit))
                        {
                            Limit = limit;

                            Log.Log((LogLevel)EmbeddedData.ReadInt32(879), string.Format(EncodedStrings.DecodeString(1089) + ((RuntimeDataFile)EmbeddedData.ReadInt32(883)).ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.ReadInt32(887));
                    }
                }
            }
        }

        private void RestorePriority(Dictionary<RuntimeDataFile, byte[]> encodedData)
        {
            if (encodedData != null)
            {
                if (encodedData.ContainsKey((RuntimeDataFile)EmbeddedData.ReadInt32(891)))
                {
                    if (encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(895)] != null)
                    {
                        string data = Encoding.Default.GetString(encodedData[(RuntimeDataFile)EmbeddedData.ReadInt32(899)]);
                        int priority = EmbeddedData.ReadInt32(903);
                        if (Int32.TryParse(data, out priority))
                        {
                            Priority = priority;

                            Log.Log((LogLevel)EmbeddedData.ReadInt32(907), string.Format(EncodedStrings.DecodeString(1089) + ((RuntimeDataFile)EmbeddedData.ReadInt32(911)).ToString() + EncodedStrings.DecodeString(1219) + Priority.ToString(), System.Array.Empty<object>()), System.Array.Empty<object>());
                        }

                        bool IsDeleted = encodedData.Remove((RuntimeDataFile)EmbeddedData.ReadInt32(915));
                    }
                }
            }
        }
        #endregion
    }
}
