' STAND-IN for the CAD host (Solid Edge): not the real host and no part of it. It offers only the
' members the add-in calls, and reads each document from a plain text model file of its own:
'   # comment
'   Set.Property=value         a property (custom properties in set "Custom")
'                              (the standard properties read as "" until set)
'   Material=name              material name
'   Thickness=metres           sheet thickness (invariant number)
'   Gage=name                  sheet-metal gage
'   Occurrence=file[;NoBom][;Quantity=n][;Unit=text]   (assemblies; file relative to the assembly)
' The document type comes from the extension: .par part, .psm sheet metal, .asm assembly, .dft draft.
Imports System.Globalization
Imports System.IO

Namespace SolidEdgeFramework_VALRETIA

    Public Enum DocumentTypeConstants
        igUnknownDocument = 0
        igPartDocument = 1
        igDraftDocument = 2
        igAssemblyDocument = 3
        igSheetMetalDocument = 4
    End Enum

    ''' <summary>What the host calls on an add-in: connect, run a command, disconnect.</summary>
    Public Interface ISolidEdgeAddIn
        ''' <summary>
        ''' The host's interface has more members than this stub. Its OnConnection also receives a
        ''' connect mode and the add-in instance, and it has an OnConnectToEnvironment call. Here
        ''' only the application is passed.
        ''' </summary>
        Sub OnConnection(ByVal Application As Application)
        Sub OnCommand(ByVal CommandID As Integer)
        ''' <summary>
        ''' The host's OnDisconnection receives a disconnect mode; this stub's takes no argument.
        ''' </summary>
        Sub OnDisconnection()
    End Interface

    ''' <summary>The host application: one document object per path, and the active document.</summary>
    Public Class Application
        Private ReadOnly _Documents As New Dictionary(Of String, SolidEdgeDocument)(StringComparer.OrdinalIgnoreCase)
        Private _ActiveDocument As SolidEdgeDocument

        Public ReadOnly Property ActiveDocument As SolidEdgeDocument
            Get
                Return _ActiveDocument
            End Get
        End Property

        Public ReadOnly Property ActiveDocumentType As DocumentTypeConstants
            Get
                If _ActiveDocument Is Nothing Then Return DocumentTypeConstants.igUnknownDocument
                Return _ActiveDocument.Type
            End Get
        End Property

        ''' <summary>Opens a model file and makes it the active document.</summary>
        Public Function OpenDocument(ByVal FileName As String) As SolidEdgeDocument
            _ActiveDocument = GetDocument(FileName)
            Return _ActiveDocument
        End Function

        Public Function GetMaterialTable() As MatTable
            Return New MatTable()
        End Function

        ''' <summary>The document of a path, read once; a missing file throws.</summary>
        Friend Function GetDocument(ByVal FileName As String) As SolidEdgeDocument
            Dim fullName As String = Path.GetFullPath(FileName)
            Dim doc As SolidEdgeDocument = Nothing
            If Not _Documents.TryGetValue(fullName, doc) Then
                Select Case Path.GetExtension(fullName).ToLowerInvariant()
                    Case ".asm"
                        doc = New SolidEdgeAssembly_VALRETIA.AssemblyDocument()
                    Case ".dft"
                        doc = New SolidEdgeDraft_VALRETIA.DraftDocument()
                    Case Else
                        doc = New SolidEdgeDocument()
                End Select
                doc.Load(Me, fullName)
                _Documents.Add(fullName, doc)
            End If
            Return doc
        End Function
    End Class

    Public Class SolidEdgeDocument
        Private ReadOnly _Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _Properties As New PropertySets()
        Private _Parent As Application
        Private _FullName As String
        Friend ReadOnly OccurrenceLines As New List(Of String)

        Friend Sub New()
        End Sub

        Friend Sub Load(ByVal App As Application, ByVal FullName As String)
            _Parent = App
            _FullName = FullName
            For Each rawLine As String In File.ReadAllLines(FullName)
                Dim line As String = rawLine.Trim()
                If line = "" OrElse line.StartsWith("#") Then Continue For
                Dim eq As Integer = line.IndexOf("="c)
                If eq < 1 Then Throw New InvalidDataException(String.Format("{0}: no key=value line: {1}", FullName, line))
                Dim key As String = line.Substring(0, eq).Trim()
                Dim value As String = line.Substring(eq + 1).Trim()
                Dim dot As Integer = key.IndexOf("."c)
                If dot > 0 Then
                    _Properties.Add(key.Substring(0, dot), key.Substring(dot + 1), value)
                ElseIf key.Equals("Occurrence", StringComparison.OrdinalIgnoreCase) Then
                    OccurrenceLines.Add(value)
                ElseIf {"Material", "Thickness", "Gage"}.Contains(key, StringComparer.OrdinalIgnoreCase) Then
                    _Values(key) = value
                Else
                    Throw New InvalidDataException(String.Format("{0}: unknown key {1}", FullName, key))
                End If
            Next
        End Sub

        Public ReadOnly Property Type As DocumentTypeConstants
            Get
                Select Case Path.GetExtension(_FullName).ToLowerInvariant()
                    Case ".par" : Return DocumentTypeConstants.igPartDocument
                    Case ".psm" : Return DocumentTypeConstants.igSheetMetalDocument
                    Case ".asm" : Return DocumentTypeConstants.igAssemblyDocument
                    Case ".dft" : Return DocumentTypeConstants.igDraftDocument
                    Case Else : Return DocumentTypeConstants.igUnknownDocument
                End Select
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return _FullName
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Path.GetFileName(_FullName)
            End Get
        End Property

        Public ReadOnly Property Parent As Application
            Get
                Return _Parent
            End Get
        End Property

        Public ReadOnly Property Properties As PropertySets
            Get
                Return _Properties
            End Get
        End Property

        ''' <summary>3: material name ("" when none); 4: sheet thickness in metres (left alone when none).</summary>
        Public Sub GetGlobalParameter(ByVal Parameter As Integer, ByRef Value As Object)
            Select Case Parameter
                Case SolidEdgePart_VALRETIA.PartGlobalConstants.MaterialName
                    Value = Setting("Material")
                Case SolidEdgePart_VALRETIA.SheetMetalGlobalConstants.SheetThickness
                    If Setting("Thickness") <> "" Then Value = Double.Parse(Setting("Thickness"), CultureInfo.InvariantCulture)
                Case Else
                    Throw New ArgumentException("Unknown global parameter: " & Parameter)
            End Select
        End Sub

        Friend Function Setting(ByVal Key As String) As String
            Dim value As String = Nothing
            Return If(_Values.TryGetValue(Key, value), value, "")
        End Function
    End Class

    Public Class MatTable
        Public Sub GetCurrentGageName(ByVal Document As SolidEdgeDocument, ByRef GageName As String)
            GageName = Document.Setting("Gage")
        End Sub
    End Class

    Public Class PropertySets
        Private ReadOnly _Sets As New Dictionary(Of String, Properties)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The standard sets and properties every document holds, empty until the model file sets them.</summary>
        Private Shared ReadOnly StandardProperties As New Dictionary(Of String, String()) From {
            {"SummaryInformation", {"Title", "Subject", "Author", "Keywords", "Comments", "Last Author", "Creation Date"}},
            {"DocumentSummaryInformation", {"Category", "Manager", "Company"}},
            {"ExtendedSummaryInformation", {"Status", "Username", "DocumentID", "Hardware"}},
            {"MechanicalModeling", {"Material"}},
            {"ProjectInformation", {"Document Number", "Revision", "Project Name"}}}

        Friend Sub New()
            For Each standardSet As KeyValuePair(Of String, String()) In StandardProperties
                For Each propName As String In standardSet.Value
                    Add(standardSet.Key, propName, "")
                Next
            Next
        End Sub

        ''' <summary>A missing set throws, as the host does.</summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As Properties
            Get
                ' Only a set name is accepted here. The host's Item also takes an index counted
                ' from 1.
                Dim props As Properties = Nothing
                If Not _Sets.TryGetValue(Name, props) Then Throw New ArgumentException("Property set not found: " & Name)
                Return props
            End Get
        End Property

        Friend Sub Add(ByVal SetName As String, ByVal PropName As String, ByVal Value As String)
            If Not _Sets.ContainsKey(SetName) Then _Sets.Add(SetName, New Properties())
            _Sets(SetName).Add(PropName, Value)
        End Sub
    End Class

    Public Class Properties
        Private ReadOnly _Props As New Dictionary(Of String, [Property])(StringComparer.OrdinalIgnoreCase)

        ''' <summary>A missing property throws, as the host does.</summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As [Property]
            Get
                ' Only a property name is accepted here. The host's Item also takes an index
                ' counted from 1.
                Dim prop As [Property] = Nothing
                If Not _Props.TryGetValue(Name, prop) Then Throw New ArgumentException("Property not found: " & Name)
                Return prop
            End Get
        End Property

        Friend Sub Add(ByVal Name As String, ByVal Value As String)
            _Props(Name) = New [Property](Value)
        End Sub
    End Class

    Public Class [Property]
        Private ReadOnly _Value As Object

        Friend Sub New(ByVal Value As Object)
            _Value = Value
        End Sub

        ''' <summary>
        ''' Read-only in this stub. The host's Property lets its Value be set.
        ''' </summary>
        Public ReadOnly Property Value As Object
            Get
                Return _Value
            End Get
        End Property
    End Class

End Namespace
