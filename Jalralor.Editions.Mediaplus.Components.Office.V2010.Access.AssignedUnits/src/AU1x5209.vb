Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports mpApp = Jalralor.Editions.Mediaplus.Components.Office.V2010
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Friend Class AU1x5209
    Inherits AssignedUnitModel

#Region " Methodes et Proprietes IAssignedUnit "

#Region " Init "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#End Region

#Region " Declaration des variables propres à l'unité "

    '- initialisation des variables

    Dim tInitFieldTableCommandes As New MyListOfString
    Dim tInitFieldTableClients As New MyListOfString
    Dim tInitFieldTableLignesCommandes As New MyListOfString

    Dim pioUserParameters As UserParameters
#End Region

#Region " Acces aux variables de base "

    Protected Property Paths() As Component.Paths
        Get
            ' The stored paths must be the Access Paths type. Any other type makes this cast
            ' throw.
            Return CType(pioPaths, mpApp.Access.Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' There is one error number per phase, consecutive from 2247153 to 2247158. Each is set on
    ''' the wrapping exception of its phase.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5209_PreInit_Error = 2247153
        AU1x5209_Init_Error = 2247154
        AU1x5209_InitComplete_Error = 2247155
        AU1x5209_PreTest_Error = 2247156
        AU1x5209_Test_Error = 2247157
        AU1x5209_TestComplete_Error = 2247158
    End Enum

#Region " Pré-Initialisation "
    '**
    '* Cette fonction est la première à être appelée par Mediaplus
    '* Vous devez simplement vérifier ici la présence de l'application
    '* directement liée à l'unité d'apprentissage, dans notre cas
    '* il s'agit donc d'Access
    '*
    '* Exemples de traitements à réaliser dans cette méthode :
    '*    - Vérifier que vous avez bien réussi à lancer l'application,
    '*    - Vérifier que l'application ouvre directement le fichier
    '*      si vous le lui demandez en ligne de commande
    '*    - etc. 
    '*
    Public Overrides Function PreInit() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '- initialisation des variables
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '- verif de l'exécution
            Dim resultPreInit As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A ReadyState other than 1 means the application is not usable. It is returned as
            ' is, and the user parameters are not saved on that path.
            If resultPreInit.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return resultPreInit
            End If

            '- sauvegarde de la clé de registre pour interdire la fenetre de démarrage

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            '- sauvegarde des parametres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            '- tache finale de l'unite
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch oExcept1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A WindowsApplicationException has already been wrapped and numbered, so it is
            ' rethrown unchanged instead of being wrapped a second time.
            Throw
        Catch oExcept2 As Exception
            ' Any other exception is wrapped with this phase's error number. The end trace is
            ' written before each exit so that every begin trace has a matching end.
            Dim eExcept As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType.ToString, oExcept2)

            eExcept.ErrorNumber = enuExceptionNumber.AU1x5209_PreInit_Error
            Trace.TraceError("Error : " & eExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw eExcept

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        '- initialisation de la classe de base
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Initialisation "
    '**
    '* Cette fonction permet d'installer tous les composants de
    '* base de l'unité d'apprentissage. Dans notre cas, et dans
    '* le cadre de la deuxième unité, il vous faut simplement charger
    '* le fichier et valider que le fichier est bien ouvert.
    '*
    '* Exemples de traitements à réaliser :
    '*    - Charger le fichier Access,
    '*    - Vérifier qu'il est bien ouvert,
    '*    - etc.
    '*
    '*******************************************************************************
    Public Overrides Function Init() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '- initialisation des variables
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pobjFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim pobjFileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            pobjFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            '- on positionne le répertoire source et on lui met d'office le répertoire cible
            pobjFolderInfos.SourceFolder = CType(pioPaths, Component.Paths).SourceFilePath
            ' The source file is copied into the learner's personal folder. Only that copy is
            ' opened and graded, and the source file stays unchanged.
            pobjFolderInfos.DestinationFolder = CType(pioPaths, Component.Paths).FullPersonalPath(Resources)

            '- on initialise l'objet FileInfos
            pobjFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            '- on ajoute ensuite l'instance à la collection FileInfosList
            pobjFolderInfos.FileInfosList.Add(pobjFileInfos)

            '- fichiers à copier
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pobjFolderInfos)

            '- ouverture d'acces
            ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(pobjFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False)

            '- tache finale de l'unite
            My.Component.Init.FinalTasks(Resources)

        Catch oExcept1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oExcept2 As Exception
            Dim eExcept As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString, oExcept2)

            eExcept.ErrorNumber = enuExceptionNumber.AU1x5209_Init_Error
            Trace.TraceError("Error : " & eExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw eExcept

        Finally

            ' This releases the local references on both the success path and the failure
            ' path.
            pobjFileInfos = Nothing
            pobjFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        '- on appelle la méthode de la classe initiale
        Return MyBase.Init()
    End Function

#End Region

#Region " Initialisation complete "
    '**
    '* Cette méthode est à utiliser dans le cadre de l'unité d'apprentissage
    '* si vous avez besoin de récupérer des données de l'application dans son état
    '* d'origine.
    '*
    '* Dans notre cas, et dans le cadre de la fin de la deuxième unité, il faut
    '* mémoriser la liste des champs des tables dans leur état d'origine.
    '*
    '*******************************************************************************
    Public Overrides Function InitComplete() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '- initialisation des variables
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            '- on récupère la liste des champs des tables avant intervention du candidat
            ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources.GetBaseStringValue("var_TableDefault"), True)

            ' The field names are read from the working copy that Init opened, before the
            ' learner changes anything. PreTest compares against these lists. The lists are
            ' only ever appended to, so a second call would add every name again.
            For j As Integer = 0 To CType(ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableCommandes_Name")), Microsoft.Office.Interop.Access.Dao.TableDef).Fields.Count - 1
                tInitFieldTableCommandes.Add(CType(ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableCommandes_Name")), Microsoft.Office.Interop.Access.Dao.TableDef).Fields(j).Name)
            Next

            For j As Integer = 0 To CType(ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")), Microsoft.Office.Interop.Access.Dao.TableDef).Fields.Count - 1
                tInitFieldTableClients.Add(CType(ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")), Microsoft.Office.Interop.Access.Dao.TableDef).Fields(j).Name)
            Next

            For j As Integer = 0 To CType(ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableLignesCommandes_Name")), Microsoft.Office.Interop.Access.Dao.TableDef).Fields.Count - 1
                tInitFieldTableLignesCommandes.Add(CType(ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableLignesCommandes_Name")), Microsoft.Office.Interop.Access.Dao.TableDef).Fields(j).Name)
            Next

        Catch oExcept1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oExcept2 As Exception
            Dim eExcept As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString, oExcept2)

            eExcept.ErrorNumber = enuExceptionNumber.AU1x5209_InitComplete_Error
            Trace.TraceError("Error : " & eExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw eExcept

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        '- on appelle la méthode de la classe initiale
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " Pré-Test "
    '**
    '* Cette méthode sera exécutée si nécessaire, et avant
    '* l'exécution du test que propose d'adapter Mediaplus pour
    '* mesurer la réalisation de l'apprentissage.
    '*
    '* Exemples de traitements à réaliser :
    '*    - Recevoir l'application si besoin ou la basculer en mode de test,
    '*    - Lire des informations et les stocker dans les pio_xxxx,
    '*    - etc.
    '*
    '*******************************************************************************
    Public Overrides Function PreTest() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '- initialisation des variables
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim resultPreTest As Client.Plugin.Base.AssignedUnit.ReadyState
            resultPreTest = My.Component.PreTest.CommonTasks(Resources)
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '- si l'application a été réquisitionné par un autre Candidat
            ApplicationManager.Activate()

            '- on vérifie que la base de données est bien ouverte
            resultPreTest = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(CType(pioPaths, mpApp.Access.Component.Paths).FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '- verification de la presence des objets necessaires au candidat
            resultPreTest = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            resultPreTest = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            resultPreTest = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableLignesCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '- on vérifie qu'Access n'est pas en mode Création
            resultPreTest = My.Component.PreTest.IsInEditMode(Resources, False)
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '- vérification de la possibilité du candidat d'utiliser le mode création/modif de la base de données
            resultPreTest = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            resultPreTest = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            resultPreTest = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableLignesCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '- vérification que les champs sont identiques
            resultPreTest = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableCommandes_Name"), tInitFieldTableCommandes, Resources, Resources.GetStringValue("var_FieldCodeCli_Name"))
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            resultPreTest = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), tInitFieldTableClients, Resources, Resources.GetStringValue("var_FieldCodeCli_Name"))
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            resultPreTest = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableCommandes_Name"), tInitFieldTableCommandes, Resources, Resources.GetStringValue("var_FieldNumCom_Name"))
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            ' The order lines table is checked against its own field list from InitComplete,
            ' with the order number field.
            resultPreTest = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableLignesCommandes_Name"), tInitFieldTableLignesCommandes, Resources, Resources.GetStringValue("var_FieldNumCom_Name"))
            If resultPreTest.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

        Catch oExcept1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oExcept2 As Exception
            Dim eExcept As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                Me.GetType.ToString, oExcept2)

            eExcept.ErrorNumber = enuExceptionNumber.AU1x5209_PreTest_Error
            Trace.TraceError("Error : " & eExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw eExcept

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        '- on appelle la méthode de la classe initiale
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "
    '**
    '* La méthode du test avant celle de suivre la progression de l'utilisateur
    '* dans le cadre de l'exploitation du logiciel. Il s'agit de la partie la
    '* plus importante de l'unité d'apprentissage.
    '*
    '* Dans notre cas, il s'agit de vérifier que les relations entre la table
    '* des commandes et la table des clients, puis entre la table des commandes
    '* et la table des lignes de commandes, ont bien été créées.
    '*
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The ByRef result is always replaced with a new instance, so nothing the caller
        ' passed in survives into the feedback.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        '- initialisation des variables
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            '- vérification du nombre de relations
            If ApplicationManager.Application.CurrentDb.Relations.Count = 2 Then
                'Relances de tests
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf ApplicationManager.Application.CurrentDb.Relations.Count > 4 Then
                'Relances trop de relations dans la base de données 
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                '- vérification de la relation table commande / Table Client

                Dim relationAdded1 As Microsoft.Office.Interop.Access.Dao.Relation = Nothing
                Dim relationAdded2 As Microsoft.Office.Interop.Access.Dao.Relation = Nothing
                '- on parcourt les objets relations de la base
                For Each relation As Microsoft.Office.Interop.Access.Dao.Relation In ApplicationManager.Application.CurrentDb.Relations
                    '- on recherche les deux relations attendues
                    If (relation.Name.ToLower = Resources.GetStringValue("var_RelationName_1").ToLower) Or (relation.Name.ToLower = Resources.GetStringValue("var_RelationName_1b").ToLower) Then
                        relationAdded1 = relation
                    End If
                    If (relation.Name.ToLower = Resources.GetStringValue("var_RelationName_2").ToLower) Or (relation.Name.ToLower = Resources.GetStringValue("var_RelationName_2b").ToLower) Then
                        relationAdded2 = relation
                    End If
                Next

                '- verification de l'existence des relation Table_Commande / Table Client puis Table_Commande / LignesCommandes
                If (relationAdded1 Is Nothing) Then
                    'Relances manque la relation Table commande / Table Client
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ElseIf (relationAdded2 Is Nothing) Then
                    'Relances manque la relation Table commande / ligne de commande
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ElseIf (relationAdded1.Attributes <> 0) And (relationAdded1.Attributes <> 256) And (relationAdded1.Attributes <> 0) And (relationAdded1.Attributes <> 4352) And (relationAdded1.Attributes <> 0) And (relationAdded1.Attributes <> 4096) Then

                    'Relances création d'une relation impropre Table Client & Table commande
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ElseIf (relationAdded2.Attributes <> 0) And (relationAdded2.Attributes <> 256) And (relationAdded2.Attributes <> 0) And (relationAdded2.Attributes <> 4352) And (relationAdded2.Attributes <> 0) And (relationAdded2.Attributes <> 4096) Then

                    'Relances création d'une relation impropre Table LCommandes & Table commande
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If
                ' This is reached only when both relations exist with accepted attributes. The
                ' early feedback returns leave Score unset, and each of them still returns Ok.
                result.Score = 100
                result.Message = Resources.HtmlWellDone

            End If

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw 'Exception déjà testé et traitée > on se contente de la transmettre
        Catch exc As Exception
            Dim enveloppe As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), exc)
            enveloppe.ErrorNumber = enuExceptionNumber.AU1x5209_Test_Error
            Trace.TraceError("Error : " & enveloppe.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw enveloppe
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

#End Region

#Region " Test Complete "
    '**
    '* Cette méthode est appelée lorsque Mediaplus a besoin de remettre
    '* en état les objets modifiés ou créés dans le cadre de l'exécution
    '* du test créé dans le cadre Test. Elle fait le travail inverse de
    '* Init et InitComplete.
    '**
    Public Overrides Function TestComplete() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '- pretraitement des données
            Dim resultTestComplete As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A ReadyState other than 1 stops cleanup here, and the working file is left open.
            resultTestComplete = My.Component.TestComplete.CommonTasks(Resources)
            If resultTestComplete.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultTestComplete
            End If

            '- fermeture du fichier
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(CType(pioPaths, mpApp.Access.Component.Paths).FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            '- restauration des parametres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            '- tache finale de l'unite
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch oExcept1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch oExcept2 As Exception
            Dim eExcept As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                Me.GetType.ToString, oExcept2)

            eExcept.ErrorNumber = enuExceptionNumber.AU1x5209_TestComplete_Error
            Trace.TraceError("Error : " & eExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw eExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base class cleanup runs only after this unit's own cleanup has succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
