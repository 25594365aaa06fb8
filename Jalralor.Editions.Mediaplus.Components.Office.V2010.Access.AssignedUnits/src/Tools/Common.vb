' Provides helpers for an Access automation add-in: reading, hiding and restoring the Trust Center
' bar registry value, adapting number and formula separators to the current culture, combining URL
' or file paths, comparing string tables, and inspecting DAO tables and Access form sections. The
' registry members are meant to be used in order: getRegTrustedBarValue records the current state,
' setRegTrustedBarValue hides the bar, and restoreTrustCenterRegKey later puts back what was
' recorded. All three read the key path from the same resource entry, so they act on one key under
' HKEY_CURRENT_USER. Most methods bracket their work with TraceHelp start and end calls.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Globalization
Imports Microsoft.Win32

Namespace Tools
    Public Class Common
#Region "Declaration"

        ''' <summary>
        ''' Récupérer l'identifiant de la langue
        ''' </summary>
        ''' <returns>indice de la langue</returns>
        ''' <remarks>Kernel32 dll. standDasrd pour windows</remarks>
        <DllImport("kernel32.dll", EntryPoint:="GetUserDefaultLCID", SetLastError:=True, CharSet:=CharSet.Auto)> _
        Public Shared Function GetUserDefaultLCID() As Integer
        End Function

        Public Enum enuObjectType
            Forms
            Tables
        End Enum

        ''' <summary>
        ''' Records what getRegTrustedBarValue found so that restoreTrustCenterRegKey can undo
        ''' setRegTrustedBarValue; the explicit numbers matter because a defaulted regState is
        ''' NoKey.
        ''' </summary>
        Public Enum regState
            NoKey = 0
            NoValue = 1
            Visible = 2
            NotVisible = 3
        End Enum
#End Region

        ''' <summary>
        ''' Instance wrapper so callers holding a Common object can reach the shared P/Invoke
        ''' declaration.
        ''' </summary>
        Public Function getUserLocaleLCID() As Integer
            Return Common.GetUserDefaultLCID()
        End Function

        ''' <summary>
        ''' lecture de la cl de registre de la barre de confiance
        ''' </summary>
        Public Function getRegTrustedBarValue(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager) As regState
            Dim regKey As RegistryKey = Nothing
            Dim regKeyUser As RegistryKey = Nothing

            TraceHelp.DebutTrace("Common", "getRegTrustedBarValue")
            Try
                ' The key is opened read-only, and only under the current user hive, with the path
                ' taken from the resource manager.
                regKey = Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_TrustCenter"), False)
                If regKey Is Nothing Then
                    TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
                    Return regState.NoKey
                Else
                    If regKey.GetValue("TrustBar") Is Nothing Then
                        TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
                        Return regState.NoValue
                    Else
                        ' A TrustBar value of "1" means the bar is hidden, and any other stored
                        ' value counts as Visible.
                        If regKey.GetValue("TrustBar").ToString = "1" Then
                            TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
                            Return regState.NotVisible
                        Else
                            TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
                            Return regState.Visible
                        End If
                    End If
                End If
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
            Finally
                If regKey Is Nothing = False Then regKey.Close()
                TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
            End Try
        End Function

        ''' <summary>
        ''' Remise à l'état initial de la cl de registre
        ''' </summary>
        Public Sub restoreTrustCenterRegKey(ByVal eRegState As regState, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager)
            Dim regKey As RegistryKey = Nothing
            Dim regKeyUser As RegistryKey = Nothing

            TraceHelp.DebutTrace("Common", "restoreTrustCenterRegKey")

            ' Each branch reverses one state recorded earlier: NoKey deletes the key created by
            ' the setter, NoValue removes only the TrustBar value, and Visible writes 0 back;
            ' NotVisible needs no action because TrustBar was already 1.
            If eRegState = regState.NoKey Then
                regKey = Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_TrustCenter"), True)
                If regKey Is Nothing = False Then
                    ' The subkey is deleted through the parent hive while the opened handle is
                    ' still held; the handle is closed afterwards.
                    Registry.CurrentUser.DeleteSubKey(resources.GetStringValue("var_registryPath_TrustCenter"))
                    regKey.Close()
                End If
            End If

            If eRegState = regState.NoValue Then
                regKey = Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_TrustCenter"), True)
                If regKey Is Nothing = False Then
                    If regKey.GetValue("TrustBar") Is Nothing = False Then regKey.DeleteValue("TrustBar")
                    regKey.Close()
                End If
            End If

            If eRegState = regState.Visible Then  'Visble = 0
                regKey = Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_TrustCenter"), True)
                If regKey Is Nothing = False Then
                    regKey.SetValue("TrustBar", "0", RegistryValueKind.DWord)
                    regKey.Close()
                End If
            End If
            TraceHelp.FinTrace("Common", "restoreTrustCenterRegKey")
        End Sub

        ''' <summary>
        ''' positionnement de la cl de registre de la barre de confiance cachée
        ''' </summary>
        Public Sub setRegTrustedBarValue(ByVal eRegState As regState, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager)
            Dim regKey As RegistryKey = Nothing

            TraceHelp.DebutTrace("Common", "setRegTrustedBarValue")
            ' When the key did not exist it is created with read/write access so the value can be
            ' written; otherwise the existing key is opened writable.
            If eRegState = regState.NoKey Then
                regKey = Registry.CurrentUser.CreateSubKey(resources.GetStringValue("var_registryPath_TrustCenter"), RegistryKeyPermissionCheck.ReadWriteSubTree)
            Else
                regKey = Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_TrustCenter"), True)
            End If
            ' TrustBar is written as a DWORD of 1 to hide the bar, except when it was already
            ' hidden, so that state is left untouched.
            If eRegState <> regState.NotVisible Then regKey.SetValue("TrustBar", "1", RegistryValueKind.DWord)
            regKey.Close()
            TraceHelp.FinTrace("Common", "setRegTrustedBarValue")
        End Sub


        ''' <summary>
        ''' conversion des sparateur dedcimaux lis au differents regional settings
        ''' </summary>
        ''' <param name="sDecimalNumber"></param>
        Public Function convertDecimalSeparator(ByVal sDecimalNumber As String) As String
            Dim sLocaleSeparator As String = ""

            ' The current culture's decimal separator replaces every period, so "3.5" becomes
            ' "3,5" under a culture such as fr-FR and stays "3.5" under en-US.
            sLocaleSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Return sDecimalNumber.Replace(".", sLocaleSeparator)
        End Function

        ''' <summary>
        ''' conversion des sparateurs de parametre lis au differents regional settings
        ''' </summary>
        ''' <param name="sFormula"></param>
        Public Function convertListSeparator(ByVal sFormula As String) As String
            Dim sLocaleDecimalSeparator As String = String.Empty
            Dim sLocaleListSeparator As String = String.Empty

            TraceHelp.DebutTrace("Common", "convertListSeparator")
            sLocaleDecimalSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            sLocaleListSeparator = CultureInfo.CurrentCulture.TextInfo.ListSeparator

            ' When the culture uses a comma both as decimal and as list separator, the list
            ' separator is switched to a semicolon so arguments stay distinct from decimals.
            If sLocaleDecimalSeparator = sLocaleListSeparator AndAlso _
            sLocaleDecimalSeparator = "," Then sLocaleListSeparator = ";"

            TraceHelp.FinTrace("Common", "convertListSeparator")
            ' Both semicolons and commas are mapped to the chosen list separator: with ";" as the
            ' separator, "f(a,b)" becomes "f(a;b)", and with "," as the separator, "f(a;b)"
            ' becomes "f(a,b)".
            Return sFormula.Replace(";", sLocaleListSeparator).Replace(",", sLocaleListSeparator)
        End Function

        ''' <summary>
        ''' permet la gestion des depass et lquivalent d'un substring
        ''' </summary>
        ''' <param name="text"></param>
        ''' <param name="startIndex"></param>
        ''' <param name="length"></param>
        Public Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
            ' Only an out-of-range start or length is caught, and it gives an empty string instead
            ' of a shortened result: ("abc", 1, 5) returns "" rather than "bc".
            Try
                Return text.Substring(startIndex, length)
            Catch ex As ArgumentOutOfRangeException
                Return String.Empty
            End Try
        End Function


        Public Function CombineUrl(ByVal sBaseUrl As String, ByVal ParamArray sPaths As String()) As String
            Dim sCurrentUrl As String = sBaseUrl
            Dim chrSeparator As Char = "/"c
            Dim oUri As Uri

            ' Trailing slashes and backslashes are removed from the base so that exactly one
            ' separator is inserted before the first segment.
            sCurrentUrl = sCurrentUrl.TrimEnd("/"c).TrimEnd("\"c)

            ' The untrimmed base is parsed as an absolute URI, so a relative or malformed base
            ' throws UriFormatException; file URIs switch the separator to a backslash.
            oUri = New Uri(sBaseUrl)
            If oUri.Scheme = Uri.UriSchemeFile Then
                chrSeparator = "\"c
            End If

            For Each sPath As String In sPaths
                sCurrentUrl = String.Format("{0}{2}{1}", sCurrentUrl, sPath.TrimStart(chrSeparator), chrSeparator)
            Next

            Return sCurrentUrl
        End Function

        ''' <summary>
        ''' Two lists are equal only when they have the same number of rows, each row pair has the
        ''' same length, and each cell matches by ordinal string comparison in the same position.
        ''' </summary>
        Public Function CompareList(ByVal oList1 As List(Of String()), ByVal oList2 As List(Of String())) As Boolean
            TraceHelp.DebutTrace("Common", "CompareList")
            If oList1.Count <> oList2.Count Then Return False
            For i As Integer = 0 To oList1.Count - 1
                If oList1(i).Length <> oList2(i).Length Then Return False
                For y As Integer = 0 To oList1(i).Length - 1
                    If oList1(i)(y).ToString <> oList2(i)(y).ToString Then Return False
                Next
            Next
            TraceHelp.FinTrace("Common", "CompareList")

            Return True
        End Function

        Public Function getListOfPrimaryFields(ByVal oTable As TableDef) As MyListOfString
            Dim oPrimaryIndex As MyListOfString = New MyListOfString
            Dim listOfIndex As New List(Of Dao.Index)
            TraceHelp.DebutTrace("Common", "getListOfPrimaryFields")
            Dim search As List(Of Dao.Index)

            ' The DAO Indexes collection is copied into a generic list so that FindAll can filter
            ' it with a predicate.
            For Each i As Dao.Index In oTable.Indexes
                listOfIndex.Add(i)
            Next

            search = listOfIndex.FindAll(AddressOf findPrimaryIndex)

            oPrimaryIndex = New MyListOfString
            ' A table without a primary index yields an empty list rather than Nothing.
            If search.Count = 0 Then Return oPrimaryIndex

            ' Only the first primary index found is used; its field names are added in the order
            ' that index lists them.
            For Each field As Dao.Field In search(0).Fields
                oPrimaryIndex.Add(field.Name)
            Next

            TraceHelp.FinTrace("Common", "getListOfPrimaryFields")

            Return oPrimaryIndex
        End Function

        ''' <summary>
        ''' Predicate for FindAll: it keeps an index only when its Primary flag is set.
        ''' </summary>
        Private Function findPrimaryIndex(ByVal index As Dao.Index) As Boolean
            Return index.Primary
        End Function

        ''' <summary>
        ''' Fonction de retour du type du control
        ''' </summary>
        ''' <param name="oControl">Control dont on cherche  avoir le type</param>
        ''' <returns>Type du control</returns>
        Public Function getControlType(ByVal oControl As Microsoft.Office.Interop.Access.Control) As Integer
            TraceHelp.DebutTrace("Common", "getControlType")
            Try
                ' ControlType is read by late binding through reflection on the COM object, and
                ' the result is converted through its string form to an Integer.
                getControlType = CInt(oControl.GetType().InvokeMember("ControlType", BindingFlags.GetProperty, Nothing, oControl, New Object() {}).ToString())
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "getControlType")
                ' Any failure to read the property gives 0, which callers compare against
                ' AcControlType values.
                getControlType = 0
            End Try
            TraceHelp.FinTrace("Common", "getControlType")
        End Function

        ''' <summary>
        ''' verifie si un control existe dans une section
        ''' </summary>
        ''' <param name="oSection"></param>
        ''' <param name="sNameControl"></param>
        Public Function FindControlName(ByVal oSection As Microsoft.Office.Interop.Access.Section, ByVal sNameControl As String) As Boolean
            TraceHelp.DebutTrace("Common", "FindControlName")
            ' A linear scan that compares names after lowercasing both sides with the current
            ' culture, so the match ignores case.
            For i As Integer = 0 To oSection.Controls.Count - 1
                If CType(oSection.Controls(i), Microsoft.Office.Interop.Access.Control).Name.ToLower() = sNameControl.ToLower() Then
                    TraceHelp.FinTrace("Common", "FindControlName")
                    Return True
                End If
            Next
            TraceHelp.FinTrace("Common", "FindControlName")
            Return False
        End Function

        ''' <summary>
        ''' verifie si un control existe dans une section et s'il est du type donn en parametre
        ''' </summary>
        ''' <param name="oSection"></param>
        ''' <param name="sNameControl"></param>
        Public Function FindControlNameType(ByVal oSection As Microsoft.Office.Interop.Access.Section, ByVal sNameControl As String, ByVal eTypecontrol As Microsoft.Office.Interop.Access.AcControlType) As Boolean
            Try
                TraceHelp.DebutTrace("Common", "FindControlNameType")
                For i As Integer = 0 To oSection.Controls.Count - 1
                    ' A control matches only when its name matches case-insensitively and
                    ' getControlType returns the requested AcControlType; because getControlType
                    ' returns 0 on failure, such a control never matches a nonzero type.
                    If CType(oSection.Controls(i), Microsoft.Office.Interop.Access.Control).Name.ToLower() = sNameControl.ToLower() AndAlso _
                    getControlType(CType(oSection.Controls(i), Microsoft.Office.Interop.Access.Control)) = eTypecontrol Then
                        TraceHelp.FinTrace("Common", "FindControlNameType")
                        Return True
                    End If
                Next
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "FindControlNameType")
                Return False
            End Try
            TraceHelp.FinTrace("Common", "FindControlNameType")
            Return False
        End Function

    End Class
End Namespace
