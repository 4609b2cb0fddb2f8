/*
 * Exception that pairs a DataCollectionErrors code with a message and, optionally, a wrapped
 * exception. The wrapped exception is kept in a private field and not passed to the base
 * constructor. As a result InnerException stays null, and the cause appears only through ToString.
 */
using System;
using BriroVan.Engine.Data;
using PrinterAudit;

namespace BriroVan.Engine
{
    [Serializable]
    public sealed class ZENVIVIAException : Exception
    {
        #region Fields (3)

        private Exception _exception;
        private DataCollectionErrors _error;
        private string _message;

        #endregion Fields

        #region Constructors (3)

        internal ZENVIVIAException(){}

        internal ZENVIVIAException(DataCollectionErrors error, string message)
        {
            _message = message;
            _error = error;
        }

        internal ZENVIVIAException(Exception ex, DataCollectionErrors error, string message)
        {
            _exception = ex;
            _message = message;
            _error = error;
        }

        #endregion

        #region Properties (2)

        /// <summary>
        /// Returns the stored message, which is null after the parameterless constructor.
        /// </summary>
        public override string Message
        {
            get { return _message; }
        }

        public DataCollectionErrors ErrorCode
        {
            get { return _error; }
            internal set { _error = value; }
        }

        #endregion Properties

        #region Methods (1)

        public override string ToString()
        {
            // Both branches format the numeric error code and the message with the same format
            // string from EncodedStrings. They then append either the base description or the
            // wrapped exception's own ToString.
            if (_exception == null)
                return String.Format(EncodedStrings.DecodeString(35960), (int)ErrorCode, Message) + base.ToString();

            return string.Format(EncodedStrings.DecodeString(35960), (int)ErrorCode, Message) + _exception.ToString();
        }

        #endregion Methods
    }
}
