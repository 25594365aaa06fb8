''' <summary>
''' Types commun à plusieurs applications dont la solution jalralorMMC
''' ATTENTION : concerne DLL : JALRALOR_EDITIONS_COMMON
''' </summary>
Friend NotInheritable Class Types

    Friend Enum enuFunctionReturnState

        ''' <summary>
        ''' 2000401 sits just below enuJALRALORCommonReturn's 2000402 block. Keep these numbers
        ''' from colliding.
        ''' </summary>
        Runtime_Serialization_XmlFormatter_Serialize_MemoryStream_Error = 2000401
    End Enum

End Class
