' Enumeration telling whether a path is a physical file path or a URL.
Imports System.Web

#Region "Enumérations"
Public Enum enuTypePath
    Physical = 1
    URL = 2
End Enum

#End Region
