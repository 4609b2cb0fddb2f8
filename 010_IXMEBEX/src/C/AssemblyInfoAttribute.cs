using System;

// ReSharper disable once CheckNamespace
namespace C {
    
    internal class AssemblyInfoAttribute : Attribute {
        public AssemblyInfoAttribute(string str) {
            
        }
    }
}
