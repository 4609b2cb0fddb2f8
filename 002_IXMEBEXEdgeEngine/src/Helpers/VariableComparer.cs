/*
 * Orders SharpSnmpLib variables by their object identifier, for use in sorting.
 */
using System;
using System.Collections.Generic;
using Lextm.SharpSnmpLib;

namespace IXMEBEX.Edge.Engine.Helpers
{
    internal class VariableComparer : IComparer<Variable> 
    { 
        // Calls Oid CompareTo implementation. 
        public int Compare(Variable x, Variable y) 
        { 
            // Null arguments are rejected, not ordered first.
            if (x == null || y == null)
            {
                throw new ArgumentNullException();
            }

            // Variables that are equal return 0. Otherwise the order comes from comparing Id
            // values, not from the variables' data.
            if (!x.Equals(y))
            {
                return x.Id.Compare(y.Id);
            }
            return 0;
        } 
        
    }
}
