namespace Evsator.Commons.SmartCards {

    /// <summary>
    /// Symbolic status words. Members have no explicit values, so their order fixes the numbers.
    /// </summary>
    public enum ApduReturnCodes {
        NUMBER_OF_BYTES,
        NORMAL_ENDING,
        APPLET_DELETED,
        AUTHENTICATION_FAILED,
        MEMORY_FAILURE,
        INCORRECT_PARAMETER_LC,
        WRONG_LENGTH_LE,
        SECURITY_STATUS_NOT_SATISFIED,
        AUTHENTICATION_METHOD_BLOCKED,
        CONDITIONS_NOT_SATISFIED,
        APPLET_SELECT_FAILED,
        INVALID_PARAMETERS_IN_DATA_FIELD,
        FUNCTION_NOT_SUPPORTED,
        APPLET_NOT_FOUND,
        INSUFFICIENT_MEMORY,
        INCORRECT_P1_OR_P2,
        REFERENCED_DATA_NOT_FOUND,
        UNKNOWN_INSTRUCTION,
        WRONG_CLASS,
        TECHNICAL_PROBLEM,
        UNKNOWN
    }
}
