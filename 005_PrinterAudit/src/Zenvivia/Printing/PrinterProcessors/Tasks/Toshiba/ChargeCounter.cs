using PrinterAudit;
using System;

namespace Zenvivia.Printing.PrinterProcessors.Tasks.Toshiba
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType = true)]
    [System.Xml.Serialization.XmlRootAttribute(Namespace = "", IsNullable = false)]
    public partial class ChargeCounter
    {

        private string doubleCountField;

        private string paperDefinitionField;

        private Counter[] counterField;

        /// <remarks/>
        public string DoubleCount
        {
            get
            {
                return this.doubleCountField;
            }
            set
            {
                this.doubleCountField = value;
            }
        }

        /// <remarks/>
        public string PaperDefinition
        {
            get
            {
                return this.paperDefinitionField;
            }
            set
            {
                this.paperDefinitionField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("Counter", IsNullable = true)]
        public Counter[] Counter
        {
            get
            {
                return this.counterField;
            }
            set
            {
                this.counterField = value;
            }
        }
    }


  


}
