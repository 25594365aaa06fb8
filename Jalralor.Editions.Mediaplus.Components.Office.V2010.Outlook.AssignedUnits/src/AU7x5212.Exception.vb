Partial Friend Class AU7x5212

#Region " Enumérations "

    ''' <summary>
    ''' 7x5212_ExceptionNumber de la classe
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        ''' <summary>
        ''' 2224346 erreur sur la procédure PreInit
        ''' </summary>
        AU7x5212_PreInit_Error = 2224346

        ''' <summary>
        ''' 2224347 erreur sur la procédure Init
        ''' </summary>
        AU7x5212_Init_Error

        ''' <summary>
        ''' 2224348 erreur sur la procédure InitComplete
        ''' </summary>
        AU7x5212_InitComplete_Error

        ''' <summary>
        ''' 2224349 erreur sur la procédure PreTest
        ''' </summary>
        AU7x5212_PreTest_Error

        ''' <summary>
        ''' 2224350 erreur sur la procédure Test
        ''' </summary>
        AU7x5212_Test_Error

        ''' <summary>
        ''' 2224351 erreur sur la procédure TestComplete
        ''' </summary>
        AU7x5212_TestComplete_Error

        ''' <summary>
        ''' 2224352 erreur sur la procédure isCorrectTemplate
        ''' </summary>
        AU7x5212_isCorrectTemplate_Error

        ''' <summary>
        ''' 2224353 erreur sur la procédure isMailFromTemplate
        ''' </summary>
        AU7x5212_isMailFromTemplate_Error

        ''' <summary>
        ''' 2224354 erreur sur la procédure getMailsOpened
        ''' </summary>
        AU7x5212_getMailsOpened_Error

        ''' <summary>
        ''' 2224355 erreur sur la procédure isMailClosed
        ''' </summary>
        AU7x5212_isMailClosed_Error

        ''' <summary>
        ''' 2224356 erreur sur la procédure getHtmlBody
        ''' </summary>
        AU7x5212_getHtmlBody_Error

    End Enum

#End Region

End Class
