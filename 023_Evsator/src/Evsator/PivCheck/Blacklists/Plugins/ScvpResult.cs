using System;
using Evsator.PivCheck.Blacklists.Plugins.scvp;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    /// <summary>
    /// Represents the results of an SCVP request. Includes all basic request/response
    /// properties and validation wanted backs / validated policies
    /// as well as exception information, if an exception occurred.
    /// </summary>
    public class ScvpResult
    {
        private int _responseVersion;
        /// <summary>
        /// Gets or sets the response version.
        /// </summary>
        public int ResponseVersion
        {
            get { return _responseVersion; }
            set { _responseVersion = value; }
        }

        private int _serverConfigurationID;
        /// <summary>
        /// Gets or sets the response server configuration ID ("unique value assigned by the SCVP server to the SCVP server configuration or policy that
        /// guided produciton of this response" RFC 5055 4.2.6).
        /// </summary>
        public int ServerConfigurationID
        {
            get { return _serverConfigurationID; }
            set { _serverConfigurationID = value; }
        }

        private DateTime _producedAt;
        /// <summary>
        /// Gets or sets the response produced at time (date and time).
        /// </summary>
        public DateTime ProducedAt
        {
            get { return _producedAt; }
            set { _producedAt = value; }
        }

        private int _responseStatusCode;
        /// <summary>
        /// Gets or sets the response status code.
        /// </summary>
        public int ResponseStatusCode
        {
            get { return _responseStatusCode; }
            set { _responseStatusCode = value; }
        }

        private DateTime _replyValTime;
        /// <summary>
        /// Gets or sets the reply validation time.
        /// </summary>
        public DateTime ReplyValTime
        {
            get { return _replyValTime; }
            set { _replyValTime = value; }
        }

        private string _wantBacks = "";
        /// <summary>
        /// Gets or sets a string representation of the response want backs (i.e. the backs that were wanted from the SCVP request, like full path with revocation).
        /// <para>Utilized for logging purposes only.</para>
        /// </summary>
        public string WantBacks
        {
            get { return _wantBacks; }
            set { _wantBacks = value; }
        }

        private string _wantBacksValue = "";
        /// <summary>
        /// Gets or sets the string value of the response's want backs (i.e. the values of the wanted backs that were found from the SCVP response).
        /// </summary>
        public string WantBacksValue
        {
            get { return _wantBacksValue; }
            set { _wantBacksValue = value; }
        }

        private string _valPolId = "";
        /// <summary>
        /// Gets or sets a string representing the ValPolId that was used to validate the SCVP response.
        /// </summary>
        public string ValPolId
        {
            get { return _valPolId; }
            set { _valPolId = value; }
        }

        private string _checks = "";
        /// <summary>
        /// Gets or sets a string representation of the checks utilized by the SCVP response.
        /// <para>Utilized for logging purposes only.</para>
        /// </summary>
        public string Checks
        {
            get { return _checks; }
            set { _checks = value; }
        }

        private int _checksStatus;
        /// <summary>
        /// Gets or sets the response checks status.
        /// </summary>
        public int ChecksStatus
        {
            get { return _checksStatus; }
            set { _checksStatus = value; }
        }

        private DateTime _nextUpdateTime;
        /// <summary>
        /// Gets or sets the response's next update time.
        /// </summary>
        public DateTime NextUpdateTime
        {
            get { return _nextUpdateTime; }
            set { _nextUpdateTime = value; }
        }

        private bool _nonce;
        /// <summary>
        /// Gets or sets an indicator whether a nonce was found in the response.
        /// </summary>
        public bool Nonce
        {
            get { return _nonce; }
            set { _nonce = value; }
        }

        private string _validationError = "";
        /// <summary>
        /// Gets or sets a string representation of review validation errors which were found in the response.
        /// </summary>
        public string ValidationError
        {
            get { return _validationError; }
            set { _validationError = value; }
        }

        private string _errorMessage = "";
        /// <summary>
        /// Gets or sets the SCVP response error message provided by the server.
        /// </summary>
        public string ErrorMessage
        {
            get { return _errorMessage; }
            set { _errorMessage = value; }
        }

        private string _commError = "";
        /// <summary>
        /// Gets or sets the communication error which may have occurred when attempting to communicate with the SCVP server.
        /// </summary>
        public string CommunicationError
        {
            get { return _commError; }
            set { _commError = value; }
        }

        private string _replyStatus = "";
        /// <summary>
        /// Gets or sets the SCVP response's reply status.
        /// </summary>
        public string ReplyStatus
        {
            get { return _replyStatus; }
            set { _replyStatus = value; }
        }

        /// <summary>
        /// Gets a value indicating whether the SCVP response status code indicated
        /// that the request was successful and the <see cref="ErrorMessage" /> is null or empty,
        /// <see cref="ValidationError"/> is null or empty, <see cref="CommunicationError"/> is null
        /// or empty, and the reply status indicates success.
        /// </summary>
        public bool Valid {
            get {
                // A reply counts as valid only when all three message strings are empty, the
                // status code is 0, and ReplyStatus begins with "success". StartsWith is
                // case-sensitive and uses the current culture.
                return string.IsNullOrEmpty(ErrorMessage) && string.IsNullOrEmpty(ValidationError) &&
                       string.IsNullOrEmpty(CommunicationError) && ResponseStatusCode == 0 &&
                       ReplyStatus.StartsWith("success");
            }
        }

        /// <summary>
        /// Gets a string describing the error which occurred as a result
        /// of the SCVP request or response.
        /// </summary>
        public string FullErrorMessage {
            get {
                string msg;
                // A non-zero status code takes priority and lists every other detail that is
                // present. The later branches each report only the first non-empty field.
                if (ResponseStatusCode != 0) {
                    // The integer is cast to the ResponseStatus.StatusCodes enum so that a known
                    // code prints its name. A code with no matching enum member prints as a bare
                    // number.
                    msg = string.Format("SCVP response indicates an error occurred: status code: {0}", ((ResponseStatus.StatusCodes) ResponseStatusCode));
                    if (!String.IsNullOrEmpty(ErrorMessage)) {
                        msg += ", error message: " + ErrorMessage;
                    }
                    if (!String.IsNullOrEmpty(ReplyStatus)) {
                        msg += ", reply status: " + ReplyStatus;
                    }
                    if (!String.IsNullOrEmpty(ValidationError)) {
                        msg += ", validation error: " + ValidationError;
                    }
                }
                else if (!String.IsNullOrEmpty(ReplyStatus)) {
                    // A reply status on its own is reported as a non-valid certificate, even when
                    // the text is "success".
                    msg = string.Format("SCVP response indicates non-valid certificate: {0}", ReplyStatus);
                }
                else if (!String.IsNullOrEmpty(CommunicationError)) {
                    msg = "Communication error during SCVP request: " + CommunicationError;
                }
                else if (!String.IsNullOrEmpty(ValidationError)) {
                    msg = "Validation error: " + ValidationError;
                }
                else {
                    msg = "Unknown failure when performing SCVP request.";
                }
                // This can add ValidationError a second time. When the status code is non-zero the
                // first branch has already appended it, so it appears twice.
                if (!String.IsNullOrEmpty(ReplyStatus) && !String.IsNullOrEmpty(ValidationError)) {
                    msg += ", " + ValidationError;
                }

                return msg;
            }
        }
    }
}
