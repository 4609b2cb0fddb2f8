using IXMEBEX.Fallback.PELRARIO.Common;
using System;
using System.Collections.Generic;
using System.Linq;

namespace DataConversion
{
    internal class SettingsParser
    {
        public List<string> Tokens;
        public string PrimaryValue;
        public string SecondaryValue;
        public bool IsActive;

        public SettingsParser(string settings)
        {
            this.Tokens = new List<string>();
            this.PrimaryValue = "";
            this.SecondaryValue = "";
            if (!string.IsNullOrWhiteSpace(settings))
            {
                if (settings.Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(143)))
                {
                    this.IsActive = true;
                    foreach (string x in new List<string>(settings.Split(',')))
                    {
                        if (!string.IsNullOrWhiteSpace(x.Trim()) && x.Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(146)))
                        {
                            KeyValuePair<string, string> keyValuePair = new KeyValuePair<string, string>(x.Split('=')[0], x.Split('=')[1]);
                            string upper1 = keyValuePair.Value.Trim();
                            string upper2 = keyValuePair.Key.Trim().ToUpper();
                            if (upper2 == StringTable.c85148a9403e6ab94c72458cb0bc361bf(149)
                                || upper2 == StringTable.c85148a9403e6ab94c72458cb0bc361bf(172))
                            {
                                if (keyValuePair.Value.Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(236)))
                                {
                                    foreach (string str in new List<string>(upper1.ToUpper().Split(',')))
                                        this.Tokens.Add(str.Trim());
                                }
                                else
                                {
                                    this.Tokens.Add(upper1.ToUpper());
                                }
                            }
                            else if (upper2 == StringTable.c85148a9403e6ab94c72458cb0bc361bf(179)
                                || upper2 == StringTable.c85148a9403e6ab94c72458cb0bc361bf(186)
                                || upper2 == StringTable.c85148a9403e6ab94c72458cb0bc361bf(200))
                            {
                                this.PrimaryValue = upper1;
                            }
                            else if (upper2 == StringTable.c85148a9403e6ab94c72458cb0bc361bf(193)
                                || upper2 == StringTable.c85148a9403e6ab94c72458cb0bc361bf(225))
                            {
                                this.SecondaryValue = upper1;
                            }
                        }
                    }
                    return;
                }
            }
            this.IsActive = false;
        }

        public bool HasTokenOne() => this.Tokens.Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(90));

        public bool HasTokenTwo() => this.Tokens.Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(97));

        public bool HasFallbackToken() => this.Tokens.Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(104)) || this.Tokens.Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(113)) || this.Tokens.Contains(StringTable.c85148a9403e6ab94c72458cb0bc361bf(132));
    }
}
