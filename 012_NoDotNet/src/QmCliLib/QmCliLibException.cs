/*
 * Defines an exception that carries an error code from a fixed enum alongside its message. One
 * constructor builds the message from the code through a static formatter, while the other takes
 * the caller's text as is, so the code and message need not match.
 */
using System;

namespace QmCliLib
{
    public class QmCliLibException : Exception
    {
        /// <summary>
        /// Members without explicit values continue from the previous one: GET_VAR_NULL is 101, and
        /// GET_ARG_ERROR through CALLX_ERROR run 201 to 207.
        /// </summary>
        public enum ErrorCodeType
        {
            SV_OK = 0,
            SV_ON_ERROR = 1,
            SV_ELSE = 2,
            SV_ERROR = 3,
            SV_LOCKED = 4,
            SV_PROMPT = 5,
            ITEM_ID_NULL = 100,
            GET_VAR_NULL,
            GET_VAR_ERROR = 200,
            GET_ARG_ERROR,
            OPEN_FILE_ERROR,
            CLOSE_FILE_ERROR,
            READ_ERROR,
            WRITE_ERROR,
            DELETE_ERROR,
            CALLX_ERROR,
            TRIGGER_ERROR = 300,
            QMNET_ERROR = 500
        }

        /// <summary>
        /// Set only by the constructors and exposed read-only, so the code cannot change after
        /// construction.
        /// </summary>
        private ErrorCodeType _ErrorCode;

        public ErrorCodeType ErrorCode
        {
            get { return _ErrorCode; }
        }

        /// <summary>
        /// The formatter is called without msg, so any code outside its seven listed cases gives
        /// just "QMCliLib ERROR."
        /// </summary>
        public QmCliLibException(ErrorCodeType errorCode)
            : base(FormatearMensaje(errorCode))
        {
            _ErrorCode = errorCode;
        }

        public QmCliLibException(ErrorCodeType errorCode, string msg)
            : base(msg)
        {
            _ErrorCode = errorCode;
        }

        /// <summary>
        /// Starts from a fixed prefix and appends a sentence for seven listed codes. Any other
        /// code, such as SV_ERROR, gets ": " plus msg, or just a period when msg is null.
        /// </summary>
        static string FormatearMensaje(ErrorCodeType errorCode, string msg = null)
        {
            string s = "QMCliLib ERROR";
            switch (errorCode)
            {
                case ErrorCodeType.ITEM_ID_NULL:
                    s += ": Item ID is null.";
                    break;
                case ErrorCodeType.GET_VAR_NULL:
                    s += ": Var name is null.";
                    break;
                case ErrorCodeType.QMNET_ERROR:
                    s += ": QMNET_ERROR.";
                    break;
                case ErrorCodeType.OPEN_FILE_ERROR:
                    s += ": Operation FileOpen failed.";
                    break;
                case ErrorCodeType.CLOSE_FILE_ERROR:
                    s += ": Operation FileClose failed.";
                    break;
                case ErrorCodeType.READ_ERROR:
                    s += ": Operation Read failed.";
                    break;
                case ErrorCodeType.WRITE_ERROR:
                    s += ": Operation Write failed.";
                    break;
                default:
                    if (msg != null)
                        s = s + ": " + msg;
                    else
                        s += ".";
                    break;
            }
            return s;
        }
    }
}
