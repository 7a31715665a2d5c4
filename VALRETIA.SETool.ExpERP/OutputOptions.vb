' Defines the export output preferences with their defaults, and a loader that reads per-user and
' shared option files for the tool. MyProgramOptions stores the shared folder and optional
' localization, then InitProfiles registers and loads the per-user options first. After that it
' registers one OutputOptions and one TransferOptions for the shared file and loads them.
' ValidateGlobalOptions then checks that the target folder and the field lists are usable. Callers
' read the outcome through HasGlobalPrefs and GlobalPrefsError and the loaded objects through
' PrefsOutput and PrefsTransfer.
Imports VALRETIA.Framework
Imports VALRETIA.Framework.Config


#Region "ProgSpecific"

#Region "Global"
''' <summary>
''' Every property implements ITransferOutputOptions. InitProfiles creates an instance and registers
''' it with ProgramOptions as a global option.
''' </summary>
<System.ComponentModel.Category("VALRETIAToolGlobalPreferences")> Public Class OutputOptions
    Implements VALRETIA.Framework.Interfaces.ITransferOutputOptions
    '   Um abwärtkompatibel zu bleiben, werden die Eigenschaften als gleichnamige kopiert
    Public Property TargetPath() As String Implements Interfaces.ITransferOutputOptions.TargetPath
    Public Property DeleteExistingFiles() As Boolean Implements Interfaces.ITransferOutputOptions.DeleteExistingFiles
    Public Property OutputGeneralMode() As VALRETIA.Framework.Interfaces.ITransferOutputOptions.eOutputMode Implements Interfaces.ITransferOutputOptions.OutputGeneralMode
    Public Property OutputEncoding() As String Implements Interfaces.ITransferOutputOptions.OutputEncoding
    Public Property DoTrailingSeparators() As Boolean Implements Interfaces.ITransferOutputOptions.DoTrailingSeparators

    <System.ComponentModel.Description("Show Message after export")> _
    <System.ComponentModel.Category("General")> Public Property ShowReadyMessage() As Boolean Implements Interfaces.ITransferOutputOptions.ShowReadyMessage

    Public Property NodeFilePattern() As String Implements Interfaces.ITransferOutputOptions.NodeFilePattern
    Public Property OutputNodesMode() As VALRETIA.Framework.Interfaces.ITransferOutputOptions.eOutputNodeMode Implements Interfaces.ITransferOutputOptions.OutputNodesMode
    Public Property NodeSectionName() As String Implements Interfaces.ITransferOutputOptions.NodeSectionName
    Public Property EnableNodeHeader() As Boolean Implements Interfaces.ITransferOutputOptions.EnableNodeHeader
    Public Property OneFieldPerLine() As Boolean Implements Interfaces.ITransferOutputOptions.OneFieldPerLine
    Public Property EnableFieldTitles() As Boolean Implements Interfaces.ITransferOutputOptions.EnableFieldTitles
    Public Property NodeTitleSeparator() As String Implements Interfaces.ITransferOutputOptions.NodeTitleSeparator
    Public Property NodeFieldSeparator() As String Implements Interfaces.ITransferOutputOptions.NodeFieldSeparator

    Public Property BomFilePattern() As String Implements Interfaces.ITransferOutputOptions.BomFilePattern
    Public Property OutputBomMode() As VALRETIA.Framework.Interfaces.ITransferOutputOptions.eOutputBomMode Implements Interfaces.ITransferOutputOptions.OutputBomMode
    Public Property BomSectionName() As String Implements Interfaces.ITransferOutputOptions.BomSectionName
    Public Property EnableBomHeader() As Boolean Implements Interfaces.ITransferOutputOptions.EnableBomHeader
    Public Property OneBomFieldPerLine() As Boolean Implements Interfaces.ITransferOutputOptions.OneBomFieldPerLine
    Public Property EnableBomTitles() As Boolean Implements Interfaces.ITransferOutputOptions.EnableBomTitles
    Public Property BomTitleSeparator() As String Implements Interfaces.ITransferOutputOptions.BomTitleSeparator
    Public Property BomFieldSeparator() As String Implements Interfaces.ITransferOutputOptions.BomFieldSeparator

    ''' <summary>
    ''' Properties not set here keep their type defaults. For example, NodeFilePattern and
    ''' BomFilePattern stay Nothing, and EnableNodeHeader and OneFieldPerLine stay False.
    ''' </summary>
    Public Sub New()
        ShowReadyMessage = True
        TargetPath = "c:\temp\ERP"
        OutputGeneralMode = Interfaces.ITransferOutputOptions.eOutputMode.SeparateNodesAndBOM
        OutputEncoding = "UTF-8"
        OutputNodesMode = Interfaces.ITransferOutputOptions.eOutputNodeMode.SeparateEachElement
        OutputBomMode = Interfaces.ITransferOutputOptions.eOutputBomMode.SeparateEachBomLevel
        NodeSectionName = ""
        BomSectionName = ""
        NodeFieldSeparator = "|"
        BomFieldSeparator = "|"
        DoTrailingSeparators = False
        DeleteExistingFiles = True
    End Sub

End Class

#End Region

#End Region

    Friend Class MyProgramOptions
        ''' <summary>
        ''' This per-class log4net logger is used only when loading the shared file throws.
        ''' </summary>
        Dim logger As log4net.ILog = _
         log4net.LogManager.GetLogger( _
         System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
        ''' <summary>
        ''' The field initializer runs before the constructor body, so _progOptions already exists
        ''' when InitProfiles uses it.
        ''' </summary>
        Dim _progOptions As New ProgramOptions(MY_NAME)
        Private _Localization As VALRETIA.Framework.Text.NLS
        Private _PrivateConfig As ToolPrivateProperties
        Private _GlobalOutputConfig As OutputOptions
        Private _GlobalTransferConfig As VALRETIA.Framework.TransferOptions
        Private _GlobalPrefFound As Boolean = False  'Global preferences loaded, decision variable
        Private _GlobalPrefsError As String = ""
        Private _GlobalPath As String

        Const MY_NAME As String = "ExpERP"
        Friend Const GLOBAL_CONFIG_FILE_NAME As String = MY_NAME & ".xml"
        Private Const PRIVATE_CONFIG_FILE_SUB_PATH As String = "VALRETIA\VALRETIA_Tools"
        Private Const PRIVATE_CONFIG_FILE_NAME As String = MY_NAME & ".xml"

        Friend Property GlobalPath() As String
            Get
                Return _GlobalPath
            End Get
            Set(ByVal value As String)
                _GlobalPath = value
            End Set
        End Property

        Friend ReadOnly Property PrivateConfig() As ToolPrivateProperties

            Get
                Return _PrivateConfig
            End Get
        End Property

        ''' <summary>
        ''' This is Nothing when GlobalPath is empty or the shared file does not exist, because the
        ''' object is created only inside the file-exists branch.
        ''' </summary>
        Friend ReadOnly Property PrefsOutput() As OutputOptions
            Get
                Return _GlobalOutputConfig
            End Get

        End Property

        Friend ReadOnly Property PrefsTransfer() As TransferOptions
            Get
                Return _GlobalTransferConfig
            End Get

        End Property

        ''' <summary>
        ''' This is True only if the shared file exists, InitializeGlobal reports it initialized,
        ''' and ValidateGlobalOptions passes.
        ''' </summary>
        Friend ReadOnly Property HasGlobalPrefs() As Boolean
            Get
                Return _GlobalPrefFound
            End Get
        End Property

        Friend ReadOnly Property GlobalPrefsError() As String
            Get
                Return _GlobalPrefsError
            End Get
        End Property

        Friend ReadOnly Property GlobalPrefsFilename() As String
            Get
                Return _progOptions.GlobalFileName
            End Get
        End Property
        Friend ReadOnly Property PrivatePrefsFilename() As String
            Get
                Return _progOptions.PrivateFileName
            End Get
        End Property

        ''' <summary>
        ''' Without a localization object, LocalText falls back to the English default texts.
        ''' </summary>
        Public Sub New(ByVal GPath As String)
            GlobalPath = GPath
            InitProfiles()

        End Sub

        Public Sub New(ByVal GPath As String, ByVal Loc As VALRETIA.Framework.Text.NLS)
            _Localization = Loc
            GlobalPath = GPath
            InitProfiles()
        End Sub

        ''' <summary>
        ''' Per-user options are set up on every construction. The shared file is touched only when
        ''' a path is given and the file exists.
        ''' </summary>
        Private Sub InitProfiles()
            _progOptions.GlobalOptType = ProgramOptions.OptTypeGlobal.optTypeXmlFile
            _progOptions.PrivateOptType = ProgramOptions.OptTypePrivate.optTypeUserXmlFile

            'Initialize private options

            _PrivateConfig = New ToolPrivateProperties()
            ' The per-user file lives under the roaming application data folder, in
            ' "VALRETIA\VALRETIA_Tools".
            _progOptions.PrivatePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" + PRIVATE_CONFIG_FILE_SUB_PATH
            ' _PrivateConfig is registered before InitializePrivate so that this call covers it.
            _progOptions.AddPrivateOption(_PrivateConfig)
            _progOptions.InitializePrivate()

            'Initialize global options
            If GlobalPath <> "" Then
                ' This branch runs only for a non-empty GlobalPath. With an empty path nothing
                ' shared is loaded, GlobalPrefsError stays "", and HasGlobalPrefs is False.
                _progOptions.GlobalFileName = GlobalPath + "\" + GLOBAL_CONFIG_FILE_NAME
                If IO.File.Exists(_progOptions.GlobalFileName) Then 'do not read not existing file
                    Try
                        _GlobalOutputConfig = New OutputOptions()     ' not assigned FilePaths must be set manually at moment
                        _GlobalTransferConfig = New TransferOptions()
                        _progOptions.AddGlobalOption(_GlobalOutputConfig)
                        _progOptions.AddGlobalOption(_GlobalTransferConfig)
                        _progOptions.InitializeGlobal(False)
                        ' The error text is copied even when loading succeeds. A non-empty value
                        ' here also makes ValidateGlobalOptions return False.
                        _GlobalPrefsError = _progOptions.GlobalError
                        _GlobalPrefFound = _progOptions.GlobalInitialized

                        ' Validation runs only when loading succeeded. It can turn True into False
                        ' but never the reverse.
                        If _GlobalPrefFound Then _GlobalPrefFound = ValidateGlobalOptions()
                    Catch ex As Exception
                        ' With no localization and an exception message "x", the stored text is
                        ' "Error in data: x".
                        _GlobalPrefsError = LocalText("Preferences.DataError", "Error in data: {0}", ex.Message)
                        _GlobalPrefFound = False
                        logger.Fatal(_GlobalPrefsError)
                    End Try
                Else
                    ' A missing file leaves _GlobalPrefFound False and PrefsOutput and
                    ' PrefsTransfer Nothing.
                    _GlobalPrefsError = LocalText("Preferences.NoPreferenceFile", "Preferences not found")
                End If

            End If
        End Sub

        ''' <summary>
        ''' The checks run in order and the first failure wins. It sets GlobalPrefsError and returns
        ''' False, and True means every check passed.
        ''' </summary>
        Private Function ValidateGlobalOptions() As Boolean
            'Check path

            With _GlobalOutputConfig
                Try
                    ' Directory.Exists returns False rather than throwing for an empty or Nothing
                    ' path. For example, the default "c:\temp\ERP" fails unless that folder exists
                    ' or the file names another one.
                    If Not IO.Directory.Exists(.TargetPath) Then
                        _GlobalPrefsError = String.Format("Target Path not found: {0}", .TargetPath)
                        Return False
                    End If
                Catch ex As Exception
                    ' This branch records the error without returning. The check right after the
                    ' With block turns it into False.
                    _GlobalPrefsError = String.Format("Error in Target Path : {0}", .TargetPath)
                End Try
            End With
            If _GlobalPrefsError <> "" Then
                Return False
            End If

            'Check output Fields

            With _GlobalTransferConfig
                ' Element fields are checked before structure fields, so with both lists empty
                ' only the element message is reported.
                If .ElementFields.Count = 0 Then
                    _GlobalPrefsError = String.Format("No Element fields defined ")
                    Return False
                End If

                ' Element fields are always required. Structure fields are required in every
                ' output mode except OnlyNodes.
                If _GlobalOutputConfig.OutputGeneralMode <> Interfaces.ITransferOutputOptions.eOutputMode.OnlyNodes Then
                    If .StructureFields.Count = 0 Then
                        _GlobalPrefsError = String.Format("No Structure fields defined ")
                        Return False
                    End If
                End If

            End With

            Return True
        End Function

        Public Sub ReadMyUserChanges()
            _progOptions.ReadUserChanges()
        End Sub

        Public Sub SaveMyUserChanges()
            _progOptions.SaveUserChanges()
        End Sub

        'Erst wenn eine NLS Strings eingebunden werden
        Private Function LocalText(ByVal MsgKey As String, ByVal DefaultText As String) As String
            ' When localization is present its text is returned and DefaultText is ignored.
            Dim iResult As Integer
            If Not _Localization Is Nothing Then
                Return _Localization.GetNLString(MsgKey, iResult)
            Else
                Return DefaultText
            End If
        End Function

        ''' <summary>
        ''' Here DefaultText is a format string with one placeholder filled from ExText1. The
        ''' localized lookup receives ExText1 as an extra argument instead.
        ''' </summary>
        Private Function LocalText(ByVal MsgKey As String, ByVal DefaultText As String, ByVal ExText1 As String) As String
            Dim iResult As Integer
            If Not _Localization Is Nothing Then
                Return _Localization.GetNLString(MsgKey, iResult, ExText1)
            Else
                Return String.Format(DefaultText, ExText1)
            End If
        End Function


    End Class
