Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports System.IO
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

''' <summary>
''' Checks the exercise in which the learner adds a combo box bound to a stored field, listing
''' values from a source table, and adds a descriptive label. The phases run PreInit, Init,
''' InitComplete, PreTest, Test, then TestComplete.
''' </summary>
Friend Class AU1x5409
    Inherits AssignedUnitModel

#Region "Private Var"
    ''' <summary>
    ''' Saved in PreInit and restored in TestComplete, so the same instance must run both phases.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Filled in InitComplete and read in PreTest. Names are only ever appended.
    ''' </summary>
    Private tInitFieldTable As New Tools.MyListOfString

#End Region

#Region "Public Method"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
#End Region

#Region "Hiden Property"

    ''' <summary>
    ''' Shadows hides the base property so this class works with the richer Component.Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The base field is cast on every read, so pioPaths must hold a Component.Paths or
            ' CType throws.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Component Event Handlers"

#Region "PreInit"
    ''' <summary>
    ''' PreInit : implémentation des actions à réaliser sur la machine cliente pour préparer l'exécution de la phase Init
    ''' </summary>
    ''' <returns>RValue de type ReadyState contenant la réponse de l'exécution de la méthode</returns>
    ''' <remarks>
    ''' En retour d'appel
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'appel de la fonction de traçage
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            'appel de la méthode PreInit du composant partagé
            Dim tRValue As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A not-ready state returns at once, and MyBase.PreInit is then not called.
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return tRValue
            End If

            'traitements communs à réaliser à ce niveau
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'certains logiciels nécessitent d'afficher des boites de dialogue à l'apparition de leur interface
            'de ce fait, à chaque lancement, il est nécessaire de cocher la case les poncuant ultérieurement
            'de ce fait une fois que le(s) message(s) s'est(sont) affiché(s), il est nécessaire de la (les) 
            'décocher puis sauvegarder cette valeur pour ne pas perturber l'utilisateur.
            'Il est aussi nécessaire de modifier le paramétrage de mise en page pour que l'écran apparaisse bien
            'positionné
            'il faut pour ce faire décocher l'option consistant à retrouver la mise en page précédante.
            'exemple d'utilisation Word et Excel 2007
            'il faut décocher la case pointée dans les dialogues, puis la replacer cochée
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

            'traitements communs à réaliser à ce niveau
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)


            'traitement de captures d'erreur
        Catch ex As Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown as is,
            ' keeping its own error number. Other exceptions are wrapped with this class's PreInit
            ' number.
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As System.Exception
            ' The original exception is kept as the inner exception, so its stack trace survives
            ' the wrapping.
            Dim oNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU1x5409_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oNewEx.ToString()))

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oNewEx

        End Try


        'appel de la fonction de traçage
        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        'appel de la méthode PreInit
        Return MyBase.PreInit

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Init : Implémentation des actions à réaliser sur la machine cliente pour initialiser l'activité
    ''' </summary>
    ''' <returns>Retour implicite de type ReadyState</returns>
    ''' <remarks>
    ''' En retour d'appel
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'appel de la fonction de traçage
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim tSourceDestination As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim tFirstFile As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try

            tSourceDestination = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            tSourceDestination.SourceFolder = Paths.SourceFilePath
            tSourceDestination.DestinationFolder = Paths.FullPersonalPath(Me.Resources)

            ' Only one file is copied, using the first source and destination name pair from the
            ' resources.
            tFirstFile = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            tSourceDestination.FileInfosList.Add(tFirstFile)

            'fonction d'initialisation : copy de fichier
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(tSourceDestination)


            'ouverture du fichier de travail
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(tSourceDestination.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False, "")

            'réalise les tâches communes de l'initialisation
            My.Component.Init.FinalTasks(Me.Resources)

            'traitement de captures d'erreur
        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As System.Exception
            Dim oNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU1x5409_Init_Error

            Trace.TraceError(String.Concat("Error : ", oNewEx.ToString))

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oNewEx
        Finally
            ' Releases the local references whether the copy and open succeeded or failed.
            tFirstFile = Nothing
            tSourceDestination = Nothing
        End Try

        'appel de la fonction de traçage
        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        'appel de la méthode Init
        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"
    ''' <summary>
    ''' InitComplete : Préparation de l'environnement de travail de l'utilisateur à la fin de l'initialisation
    ''' pour faire suite au fonction Init ( post - Init )
    ''' </summary>
    ''' <returns>Retour implicite</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'appel de la fonction de traçage
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Dim db As Database

        Try
            ' Selects the form in the database window before opening it in design view, so the
            ' learner starts editing the exercise form.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, Resources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_Form"), AcFormView.acDesign)

            db = My.Component.ApplicationManager.Application.CurrentDb()
            Dim iMID As Integer
            ' Takes a snapshot of the table's field names while the database is still as copied.
            ' PreTest hands this list to FieldTableOK to compare against the table's current
            ' fields.
            For iMID = 0 To db.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(db.TableDefs(Resources.GetStringValue("Var_Table")).Fields(iMID).Name())
            Next

            'traitement de captures d'erreur
        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim oNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU1x5409_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", oNewEx.ToString))

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oNewEx
        Finally
            ' Drops the DAO Database reference once the field names have been read.
            db = Nothing
        End Try


        'appel de la fonction de traçage
        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        'appel de la méthode InitComplete
        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' PreTest : implémentation des actions à réaliser sur la machine cliente pour préparer la vérification de l'exécution de la phase Test
    ''' </summary>
    ''' <returns>RValue de type ReadyState contenant la réponse de l'exécution de la méthode : ReadyState de type Ready ou Else</returns>
    ''' <remarks>
    ''' En retour d'appel
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'appel de la fonction de traçage
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            'traitements communs
            Dim tRValue As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns its not-ready state as soon as it fails, so later checks and
            ' MyBase.PreTest are skipped.
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return tRValue
            End If

            'met l'application au premier plan
            My.Component.ApplicationManager.Activate()

            'is database opened ?
            tRValue = My.Component.PreTest.IsDatabaseOpened(Me.Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return tRValue
            End If

            ' La table Affectations_UO doit exister
            tRValue = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return tRValue
            End If

            ' Le formulaire Formulaire_Affectation_UO doit exister
            tRValue = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Resources)
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return tRValue
            End If

            ' Le formulaire Formulaire_Affectation_UO doit être ouvert
            tRValue = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Resources)
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return tRValue
            End If

            ' Le formulaire Formulaire_Affectation_UO doit être actif
            tRValue = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Resources)
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return tRValue
            End If

            ' ni la base ni le formulaire ne doivent être en cours de modification
            tRValue = My.Component.PreTest.IsInEditMode(Resources, False)
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return tRValue
            End If

            ' la table Affectations_UO doit être en mode création (Normal)
            tRValue = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return tRValue
            End If

            ' Le formulaire_affectation_UO doit être en mode création (Normal)
            tRValue = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Form"), AcObjectType.acForm, Resources)
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return tRValue
            End If

            ' Le Formulaire_Affectation_UO doit etre a la source
            tRValue = My.Component.PreTest.SourceFormOK(Resources.GetStringValue("Var_Form"), Resources.GetStringValue("Var_Table"), Resources)
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return tRValue
            End If


            ' La table Affectations_UO doit contenir les champs relevés à l'initialisation
            tRValue = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Me.Resources, "")
            ' The empty last argument is passed through to FieldTableOK unchanged.
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return tRValue
            End If

            'traitement de captures d'erreur
        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As System.Exception
            Dim oNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU1x5409_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oNewEx.ToString))

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oNewEx

        End Try

        'appel de la fonction de traçage
        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        'appel de la méthode PreTest
        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' Test : Vérification que l'exécution de l'item a été correctement réalisée par l'élève
    ''' </summary>
    ''' <param name="result"> objet result contient le score et le message indiquant le résultat à proposer à l'utilisateur</param>
    ''' <returns>Retour implicite de type ReadyState</returns>
    ''' <remarks>
    ''' En retour d'appel
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim oComboBox As Microsoft.Office.Interop.Access.ComboBox = Nothing
        Dim bLabelListExist As Boolean = False
        Dim nResult As Integer = 0
        ' A new Result replaces whatever the caller passed in, so nothing from an earlier attempt
        ' is carried over.
        result = New Interfaces.AssignedUnit.Result()


        'appel de la fonction de traçage
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            '=> Le Formulaire_Affectation_UO doit comporter un controle Liste_Sources_Controle de type ComboBox lié 
            '   au champ Sources_Controle de la table Affectations_UO

            '   Récuperer le formulaire sources à ouvrir
            oForm = My.Component.ApplicationManager.Application.Forms(Resources.GetStringValue("Var_Form"))

            ' The combo box comes back through the ByRef argument as the last one found in the
            ' detail section. It is only used when exactly one exists. The label flag is set
            ' separately and does not depend on which combo box was found.
            nResult = countComboBox(oForm, oComboBox, bLabelListExist)
            ' The checks run in a fixed order, and the first failure decides the single message
            ' shown. Each failure still returns Ready, because the outcome is carried in result,
            ' not in the ReadyState.
            If nResult = 0 Then
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            If nResult > 1 Then
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Opening brackets are stripped before the search, so "FROM [T]" and "FROM T" both
            ' contain "FROM T". The test is a case-sensitive substring match: the keyword must be
            ' uppercase FROM, followed by one space and the table name as spelled in
            ' Var_SourceListTable. For example, "SELECT [T].[F] FROM [T];" becomes "SELECT T].F]
            ' FROM T];", which passes.
            If oComboBox.RowSource.Replace("[", "").IndexOf("FROM " & Resources.GetStringValue("Var_SourceListTable")) = -1 Then
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' This search runs on the unmodified RowSource, so the field must appear in fully
            ' bracketed, table-qualified form "[T].[F]". A bare F or T.F fails here even after the
            ' FROM check passed.
            If oComboBox.RowSource.IndexOf("[" & Resources.GetStringValue("Var_SourceListTable") & "].[" & Resources.GetStringValue("Var_SourceListField") & "]") = -1 Then
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' The whole ControlSource must equal Var_StoredField, ignoring case only. A leading
            ' "=", brackets or a table prefix makes it differ.
            If Not oComboBox.ControlSource.ToLower = Resources.GetStringValue("Var_StoredField").ToLower Then
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            '   Un label descriptif doit préciser à l'utilisateur la liste et/où saisir les informations à controler
            If bLabelListExist = False Then
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            '=> Si toutes les conditions sont réunies, alors l'exercice est validé 
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

            'traitement de captures d'erreur
        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As System.Exception
            Dim oNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString()), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU1x5409_Test_Error
            Trace.TraceError(String.Concat("Error : ", oNewEx.ToString))

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oNewEx

        Finally
            ' Releases the Access form and combo box references on every exit path, including the
            ' early returns.
            oForm = Nothing
            oComboBox = Nothing
        End Try

        'si toutes les vérifications sont OK
        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Reached only after every check has passed and the score has been set.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Counts the combo boxes in the form's detail section and returns the last one through
    ''' oListBox. It sets bLabel when a label with the expected caption is present. It returns 0 on
    ''' empty sections and on any error.
    ''' </summary>
    Public Function countComboBox(ByVal oForm As Microsoft.Office.Interop.Access.Form, ByRef oListBox As Microsoft.Office.Interop.Access.ComboBox, ByRef bLabel As Boolean) As Integer

        Dim iReturn As Integer = 0
        Dim iMIDC As Integer
        Dim cCommon As New Tools.Common

        Try
            bLabel = False
            Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "countComboBox")

            ' Only the detail section is scanned, so combo boxes or labels placed in the header or
            ' footer are not counted.
            For iMIDC = 0 To oForm.Section(AcSection.acDetail).Controls.Count - 1

                If cCommon.getControlType(oForm.Section(AcSection.acDetail).Controls(iMIDC)) = AcControlType.acComboBox Then
                    oListBox = oForm.Section(AcSection.acDetail).Controls(iMIDC)
                    iReturn += 1
                End If

                If cCommon.getControlType(oForm.Section(AcSection.acDetail).Controls(iMIDC)) = AcControlType.acLabel Then
                    ' The label must match Var_LabelList over its whole caption, ignoring case.
                    ' Any label in the detail section counts, whether or not it is attached to the
                    ' combo box.
                    If CType(oForm.Section(AcSection.acDetail).Controls(iMIDC), Microsoft.Office.Interop.Access.Label).Caption.ToLower = Resources.GetStringValue("Var_LabelList").ToLower Then
                        bLabel = True
                    End If
                End If
            Next

        Catch ex As System.Exception
            ' Any error while scanning returns 0, which Test reports as Html_Response_A (no combo
            ' box). bLabel keeps whatever value it had reached before the error.
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "countComboBox", "0")
            Return 0
        Finally
            cCommon = Nothing
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "countComboBox", iReturn.ToString)
        Return iReturn
    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' TestComplete : Traitement de nettoyage à réaliser après le passage de la phase de vérification ( post - Test )
    ''' </summary>
    ''' <returns>Retour implicite de type ReadyState</returns>
    ''' <remarks>
    ''' En retour d'appel
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'appel de la fonction de traçage
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            'traitements communs
            Dim tRValue As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When the common tasks are not ready, the working file is neither closed nor restored
            ' or deleted.
            If Not tRValue.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                'appel de la fonction de traçage
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return tRValue
            End If


            'Implémentation des actions à réaliser sur la machine cliente 
            '    pour faire suite au test de validation (fermeture des fichiers ouverts, etc)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            'Restore UserParams
            My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)

            'Effectue les tâches avant de quitter 
            '    Suppression des fichiers et des dossiers
            '    remontée des trace intermédiaire
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Resources.GetStringValue("File_DestinationName_1"))

            'traitement de captures d'erreur
        Catch ex As Common.Exceptions.WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim oNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU1x5409_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", oNewEx.ToString))

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oNewEx

        End Try

        'appel de la fonction de traçage
        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        'appel de la méthode TestComplete
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

#Region "Private Enum"

    ''' <summary>
    ''' Each phase has its own code, so a logged error identifies which phase failed. The values are
    ''' consecutive, one per phase.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5409_PreInit_Error = 2247283
        AU1x5409_Init_Error = 2247284
        AU1x5409_InitComplete_Error = 2247285
        AU1x5409_PreTest_Error = 2247286
        AU1x5409_Test_Error = 2247287
        AU1x5409_TestComplete_Error = 2247288
    End Enum

#End Region

End Class
