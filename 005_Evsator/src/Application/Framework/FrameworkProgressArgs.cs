/*
 * Carries one progress report as a plain set of mutable values: thirteen properties, each a direct
 * get and set over its own private field. There is no validation, no event and no link between the
 * values. A new instance holds the type defaults (null references, false, zero) for anything not
 * assigned, so a reader cannot tell an unset flag or count from one explicitly set to false or
 * zero.
 */
using System;
using Evsator.Application.Framework.DoorControl;

namespace Evsator.Application.Framework
{
    public class FrameworkProgressArgs
    {
        /// <summary>
        /// Each field backs exactly one property below, and nothing else in the class reads or
        /// writes them.
        /// </summary>
        private FrameworkState _CurrentState;
        private bool _OperationSuccessful;
        private string _Message;
        private ICardholderCredentials _Credentials;
        private Exception _Exception;
        private bool _OperationCanceled;
        private RegistrationConfirmation _RegistrationConfirmation;
        /// <summary>
        /// MaxIterations, LimitAttempts and AttemptsRemaining are stored independently. Nothing
        /// here keeps AttemptsRemaining within MaxIterations or ties it to LimitAttempts, so any
        /// consistency rests with whoever sets them.
        /// </summary>
        private int _MaxIterations;
        private bool _LimitAttempts;
        private int _AttemptsRemaining;
        private bool _CertificatesPostponed;
        /// <summary>
        /// Named in a different style from the other fields, but it backs WiegandConverter the same
        /// way.
        /// </summary>
        private IWiegandConverter wiegandConverter;
        private PromptResult _PromptResult;

        public FrameworkState CurrentState
        {
            get
            {
                return _CurrentState;
            }
            set
            {
                _CurrentState = value;
            }
        }

        public bool OperationSuccessful
        {
            get
            {
                return _OperationSuccessful;
            }
            set
            {
                _OperationSuccessful = value;
            }
        }

        public string Message
        {
            get
            {
                return _Message;
            }
            set
            {
                _Message = value;
            }
        }

        /// <summary>
        /// The fully qualified name resolves to the same ICardholderCredentials as the field, since
        /// the class sits in that namespace.
        /// </summary>
        public Evsator.Application.Framework.ICardholderCredentials Credentials
        {
            get
            {
                return _Credentials;
            }
            set
            {
                _Credentials = value;
            }
        }

        /// <summary>
        /// Stored without any check against OperationSuccessful or OperationCanceled, so a report
        /// may carry an exception together with either flag, or none at all.
        /// </summary>
        public Exception Exception
        {
            get
            {
                return _Exception;
            }
            set
            {
                _Exception = value;
            }
        }

        public bool OperationCanceled
        {
            get
            {
                return _OperationCanceled;
            }
            set
            {
                _OperationCanceled = value;
            }
        }

        public RegistrationConfirmation RegistrationConfirmation
        {
            get
            {
                return _RegistrationConfirmation;
            }
            set
            {
                _RegistrationConfirmation = value;
            }
        }

        public int MaxIterations
        {
            get
            {
                return _MaxIterations;
            }
            set
            {
                _MaxIterations = value;
            }
        }

        public bool LimitAttempts
        {
            get
            {
                return _LimitAttempts;
            }
            set
            {
                _LimitAttempts = value;
            }
        }

        public int AttemptsRemaining
        {
            get
            {
                return _AttemptsRemaining;
            }
            set
            {
                _AttemptsRemaining = value;
            }
        }

        public bool CertificatesPostponed
        {
            get
            {
                return _CertificatesPostponed;
            }
            set
            {
                _CertificatesPostponed = value;
            }
        }

        public IWiegandConverter WiegandConverter
        {
            get
            {
                return wiegandConverter;
            }
            set
            {
                wiegandConverter = value;
            }
        }

        public PromptResult PromptResult
        {
            get
            {
                return _PromptResult;
            }
            set
            {
                _PromptResult = value;
            }
        }

        /// <summary>
        /// Sets nothing; every value comes from the property setters after construction.
        /// </summary>
        public FrameworkProgressArgs() { }
    }
}
