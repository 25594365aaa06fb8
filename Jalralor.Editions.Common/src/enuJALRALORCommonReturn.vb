''' <summary>
''' Return codes for function outcomes, where 1 means success and errors are seven-digit numbers
''' grouped by region. Member names join namespace, class, method and reason with double
''' underscores.
''' </summary>
Public Enum enuJALRALORCommonReturn

#Region " Constantes _Traitement_OK "

    _Traitement_OK = 1
#End Region

#Region "JALRALOR_EDITIONS_COMMON"

    ''' <summary>
    ''' Types.enuFunctionReturnState already holds 2000401, so this block starts at 2000402, and the
    ''' next free code is 2000408.
    ''' </summary>
    JALRALOR_Editions_Common_SQLNetExecute__piCheckCnxState__Error = 2000402
    JALRALOR_Editions_Common_Cryptography__SimpleEncryption__Decrypt__ProvidedStringNotBase64 = 2000403
    JALRALOR_Editions_Common_Cryptography__SimpleEncryption__Encrypt__ProvidedStringNotValidToEncrypt = 2000404
    JALRALOR_Editions_Common_Cryptography__Encryption__Symmetric__Decrypt__Error = 2000405
    JALRALOR_Editions_Common_Cryptography__Encryption__Symmetric__Encrypt__Error = 2000406
    AdminInet_JALRALORAdmin_clsJALRALORAdoDb_piCheckCnxState_ErreurGeneree = 2000407

#End Region

#Region "Jalralor.Editions.MEDIAplus1.5"

    ''' <summary>
    ''' 2017717 is unassigned, and the codes in use are 2017716 and 2017718–2017720.
    ''' </summary>
    JALRALOR_Editions_MEDIAplus_DataAccess__SQLBddConfig__piGetCnxParamsFromFile__CfgBddFileNotFound = 2017716
    JALRALOR_Editions_MEDIAplus_DataAccess__SQLBddConfig__piGetCnxParamsFromFile__NoAvailableParametersForServerName = 2017718
    JALRALOR_Editions_MEDIAplus_DataAccess__SQLBddConfig__piGetCnxParamsFromFile__NoAvailableParametersForDatabaseName = 2017719
    JALRALOR_Editions_MEDIAplus_DataAccess__SQLNetReader__ExecuteReader__ErrorExecute = 2017720

#End Region

End Enum
