namespace TorriBex.SmartCard.Properties
{
    [System.Diagnostics.DebuggerNonUserCode]
    internal class Resource
    {
        private static System.Resources.ResourceManager resourceMan;

        private static System.Globalization.CultureInfo resourceCulture;

        internal Resource()
        {
        }

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    System.Resources.ResourceManager temp = new System.Resources.ResourceManager("TorriBex.SmartCard.Properties.Resource", typeof(Resource).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Globalization.CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static string AppletSelectException
        {
            get { return ResourceManager.GetString("AppletSelectException", resourceCulture); }
        }

        internal static string BufferDataNotValidException
        {
            get { return ResourceManager.GetString("BufferDataNotValidException", resourceCulture); }
        }

        internal static string BufferNotValidASN1ContainerException
        {
            get { return ResourceManager.GetString("BufferNotValidASN1ContainerException", resourceCulture); }
        }

        internal static string CardApplicationSelectingUnknownException
        {
            get { return ResourceManager.GetString("CardApplicationSelectingUnknownException", resourceCulture); }
        }

        internal static string CardAuthenticationException
        {
            get { return ResourceManager.GetString("CardAuthenticationException", resourceCulture); }
        }

        internal static string CardMessageExchangeException
        {
            get { return ResourceManager.GetString("CardMessageExchangeException", resourceCulture); }
        }

        internal static string CardReaderNotOpenException
        {
            get { return ResourceManager.GetString("CardReaderNotOpenException", resourceCulture); }
        }

        internal static string CardReadingException
        {
            get { return ResourceManager.GetString("CardReadingException", resourceCulture); }
        }

        internal static string CardWritingDataException
        {
            get { return ResourceManager.GetString("CardWritingDataException", resourceCulture); }
        }

        internal static string CheckAuthCryptogramException
        {
            get { return ResourceManager.GetString("CheckAuthCryptogramException", resourceCulture); }
        }

        internal static string ContainerDataReadException
        {
            get { return ResourceManager.GetString("ContainerDataReadException", resourceCulture); }
        }

        internal static string ContainerSelectException
        {
            get { return ResourceManager.GetString("ContainerSelectException", resourceCulture); }
        }

        internal static string ContextNotSetException
        {
            get { return ResourceManager.GetString("ContextNotSetException", resourceCulture); }
        }

        internal static string DataLengthUnexpectedException
        {
            get { return ResourceManager.GetString("DataLengthUnexpectedException", resourceCulture); }
        }

        internal static string DataReadLengthNotValidException
        {
            get { return ResourceManager.GetString("DataReadLengthNotValidException", resourceCulture); }
        }

        internal static string DatasetGetException
        {
            get { return ResourceManager.GetString("DatasetGetException", resourceCulture); }
        }

        internal static string ExternalAuthenticationException
        {
            get { return ResourceManager.GetString("ExternalAuthenticationException", resourceCulture); }
        }

        internal static string FASCNInvalidLengthParseException
        {
            get { return ResourceManager.GetString("FASCNInvalidLengthParseException", resourceCulture); }
        }

        internal static string FileSelectionException
        {
            get { return ResourceManager.GetString("FileSelectionException", resourceCulture); }
        }

        internal static string FingerPrintTemplateDuressNotAllowed
        {
            get { return ResourceManager.GetString("FingerPrintTemplateDuressNotAllowed", resourceCulture); }
        }

        internal static string GetAuthCryptogramException
        {
            get { return ResourceManager.GetString("GetAuthCryptogramException", resourceCulture); }
        }

        internal static string GetChallengeDataException
        {
            get { return ResourceManager.GetString("GetChallengeDataException", resourceCulture); }
        }

        internal static string GetLifecycleDataException
        {
            get { return ResourceManager.GetString("GetLifecycleDataException", resourceCulture); }
        }

        internal static string GetResponseDataException
        {
            get { return ResourceManager.GetString("GetResponseDataException", resourceCulture); }
        }

        internal static string GetSerialNumberException
        {
            get { return ResourceManager.GetString("GetSerialNumberException", resourceCulture); }
        }

        internal static string ImageSizeNotValidException
        {
            get { return ResourceManager.GetString("ImageSizeNotValidException", resourceCulture); }
        }

        internal static string InternalAuthenticationException
        {
            get { return ResourceManager.GetString("InternalAuthenticationException", resourceCulture); }
        }

        internal static string MCardConnectException
        {
            get { return ResourceManager.GetString("MCardConnectException", resourceCulture); }
        }

        internal static string MCardReadMemoryException
        {
            get { return ResourceManager.GetString("MCardReadMemoryException", resourceCulture); }
        }

        internal static string MCardWaitForCardStateException
        {
            get { return ResourceManager.GetString("MCardWaitForCardStateException", resourceCulture); }
        }

        internal static string MCardWriteMemoryException
        {
            get { return ResourceManager.GetString("MCardWriteMemoryException", resourceCulture); }
        }

        internal static string MemoryCardHandleNotSetException
        {
            get { return ResourceManager.GetString("MemoryCardHandleNotSetException", resourceCulture); }
        }

        internal static string MifareAuthenticationException
        {
            get { return ResourceManager.GetString("MifareAuthenticationException", resourceCulture); }
        }

        internal static string MifareLoadKeyException
        {
            get { return ResourceManager.GetString("MifareLoadKeyException", resourceCulture); }
        }

        internal static string MifareReadBlockException
        {
            get { return ResourceManager.GetString("MifareReadBlockException", resourceCulture); }
        }

        internal static string MifareWriteBlockException
        {
            get { return ResourceManager.GetString("MifareWriteBlockException", resourceCulture); }
        }

        internal static string PINAppletSelectFailedException
        {
            get { return ResourceManager.GetString("PINAppletSelectFailedException", resourceCulture); }
        }

        internal static string PINCardSendAuthenticationMethodBlocked
        {
            get { return ResourceManager.GetString("PINCardSendAuthenticationMethodBlocked", resourceCulture); }
        }

        internal static string PINCardSendCommandParametersIncorrect
        {
            get { return ResourceManager.GetString("PINCardSendCommandParametersIncorrect", resourceCulture); }
        }

        internal static string PINCardSendException
        {
            get { return ResourceManager.GetString("PINCardSendException", resourceCulture); }
        }

        internal static string PINCardSendKeyReferenceNotFound
        {
            get { return ResourceManager.GetString("PINCardSendKeyReferenceNotFound", resourceCulture); }
        }

        internal static string PINChangeException
        {
            get { return ResourceManager.GetString("PINChangeException", resourceCulture); }
        }

        internal static string PINInvalidException
        {
            get { return ResourceManager.GetString("PINInvalidException", resourceCulture); }
        }

        internal static string PINLockedException
        {
            get { return ResourceManager.GetString("PINLockedException", resourceCulture); }
        }

        internal static string PINVerifyFailedException
        {
            get { return ResourceManager.GetString("PINVerifyFailedException", resourceCulture); }
        }

        internal static string PIVAppletSelectException
        {
            get { return ResourceManager.GetString("PIVAppletSelectException", resourceCulture); }
        }

        internal static string PIVTransitionalAppletSelectException
        {
            get { return ResourceManager.GetString("PIVTransitionalAppletSelectException", resourceCulture); }
        }

        internal static string ProtocolNotSetException
        {
            get { return ResourceManager.GetString("ProtocolNotSetException", resourceCulture); }
        }

        internal static string ReaderNameNotSetException
        {
            get { return ResourceManager.GetString("ReaderNameNotSetException", resourceCulture); }
        }

        internal static string ReadTagBufferReturnNoStatusWordsException
        {
            get { return ResourceManager.GetString("ReadTagBufferReturnNoStatusWordsException", resourceCulture); }
        }

        internal static string ReadValueBufferReturnNoStatusWordsException
        {
            get { return ResourceManager.GetString("ReadValueBufferReturnNoStatusWordsException", resourceCulture); }
        }

        internal static string SCardCancelError
        {
            get { return ResourceManager.GetString("SCardCancelError", resourceCulture); }
        }

        internal static string SCardConnectException
        {
            get { return ResourceManager.GetString("SCardConnectException", resourceCulture); }
        }

        internal static string SCardDisconnectException
        {
            get { return ResourceManager.GetString("SCardDisconnectException", resourceCulture); }
        }

        internal static string SCardEstablishContextException
        {
            get { return ResourceManager.GetString("SCardEstablishContextException", resourceCulture); }
        }

        internal static string SCardGetStatusChangeException
        {
            get { return ResourceManager.GetString("SCardGetStatusChangeException", resourceCulture); }
        }

        internal static string SCardTransmitException
        {
            get { return ResourceManager.GetString("SCardTransmitException", resourceCulture); }
        }

        internal static string SmardCardAPDUClassInvalid
        {
            get { return ResourceManager.GetString("SmardCardAPDUClassInvalid", resourceCulture); }
        }

        internal static string SmartCardAPDUInstructionInvalid
        {
            get { return ResourceManager.GetString("SmartCardAPDUInstructionInvalid", resourceCulture); }
        }

        internal static string SmartCardAPDULcInvalid
        {
            get { return ResourceManager.GetString("SmartCardAPDULcInvalid", resourceCulture); }
        }

        internal static string SmartCardAPDULeInvalid
        {
            get { return ResourceManager.GetString("SmartCardAPDULeInvalid", resourceCulture); }
        }

        internal static string SmartCardAPDUParameterInvalid
        {
            get { return ResourceManager.GetString("SmartCardAPDUParameterInvalid", resourceCulture); }
        }

        internal static string SmartCardFileNotSelected
        {
            get { return ResourceManager.GetString("SmartCardFileNotSelected", resourceCulture); }
        }

        internal static string SmartCardHandleNotSetException
        {
            get { return ResourceManager.GetString("SmartCardHandleNotSetException", resourceCulture); }
        }

        internal static string SmartCardSecurityNotSatisfied
        {
            get { return ResourceManager.GetString("SmartCardSecurityNotSatisfied", resourceCulture); }
        }

        internal static string SmartCardUndefinedError
        {
            get { return ResourceManager.GetString("SmartCardUndefinedError", resourceCulture); }
        }

        internal static string TagBufferMinimumLengthException
        {
            get { return ResourceManager.GetString("TagBufferMinimumLengthException", resourceCulture); }
        }

        internal static string TagBufferNotFoundException
        {
            get { return ResourceManager.GetString("TagBufferNotFoundException", resourceCulture); }
        }

        internal static string TWICAppletSelectException
        {
            get { return ResourceManager.GetString("TWICAppletSelectException", resourceCulture); }
        }

        internal static string UpdateBinaryException
        {
            get { return ResourceManager.GetString("UpdateBinaryException", resourceCulture); }
        }

        internal static string ValueBufferReadException
        {
            get { return ResourceManager.GetString("ValueBufferReadException", resourceCulture); }
        }
    }
}
