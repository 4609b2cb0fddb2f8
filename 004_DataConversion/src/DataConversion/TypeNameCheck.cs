using IXMEBEX.Edge.Common;

namespace DataConversion
{
    public class TypeNameCheck : ObfuscationCheck
    {
        public TypeNameCheck()
        {
        }

        public override string FriendlyName => StringTable.c85148a9403e6ab94c72458cb0bc361bf(1);

        protected override bool IsObfuscated()
        {
            return typeof(TypeNameCheck).Name != StringTable.c85148a9403e6ab94c72458cb0bc361bf(24);
        }
    }
}
