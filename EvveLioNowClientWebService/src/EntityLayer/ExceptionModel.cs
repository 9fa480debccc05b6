/*
 * Turns an exception into a plain object that can be serialized. The Exception constructor copies
 * the message and stack trace, then wraps each inner exception in turn, so the chain becomes
 * nested models. ToString returns only the message.
 */
namespace EvveLioNowClientWebService.EntityLayer
{
    using System;

    public class ExceptionModel
    {
        /// <summary>
        /// XmlSerializer needs a public parameterless constructor.
        /// </summary>
        public ExceptionModel()
        {
        }

        public ExceptionModel(string message)
        {
            Message = message;
        }

        public ExceptionModel(Exception ex) : this(ex.Message)
        {
            StackTrace = ex.StackTrace;
            if (ex.InnerException != null)
            {
                InnerException = new ExceptionModel(ex.InnerException);
            }
        }

        public virtual string Message { get; set; }

        public string StackTrace { get; set; }

        public ExceptionModel InnerException { get; set; }

        public override string ToString()
        {
            return Message;
        }
    }
}
