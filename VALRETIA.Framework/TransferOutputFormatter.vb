Imports System.IO
Imports System.Text
Imports eOutputMode = VALRETIA.Framework.Interfaces.ITransferOutputOptions.eOutputMode

''' <summary>
''' Writes what an input parser read as text files: one record per element (node) and one block
''' per unique assembly (BOM), under the output options. Files stay open until FinalizeOuput.
''' </summary>
Public Class TransferOutputFormatter
    Implements ITransferOutputFormatter

    ''' <summary>
    ''' Set by InitOutput and read by every write; InitOutput must run before WriteNodes, WriteBom
    ''' or OpenFile, or these fail on a Nothing reference.
    ''' </summary>
    Private _Options As ITransferOutputOptions
    Private _Parser As ITransferInputParser
    Private _Encoding As Encoding
    ''' <summary>
    ''' One writer per output file name, compared case-insensitively, so all elements whose names
    ''' resolve to the same path share one open writer; FinalizeOuput closes them all and empties
    ''' the table.
    ''' </summary>
    Private ReadOnly _Writers As New Dictionary(Of String, StreamWriter)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Entries "fileName|Node" and "fileName|Bom" mark a header as already written or not wanted
    ''' for that file, so each header appears at most once per file in one export.
    ''' </summary>
    Private ReadOnly _Headers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Property ErrText As String = "" Implements ITransferOutputFormatter.ErrText

    Public Function InitOutput(ByVal OOptions As ITransferOutputOptions, ByVal TOptions As ITransferInputParser) As Boolean Implements ITransferOutputFormatter.InitOutput
        _Options = OOptions
        _Parser = TOptions
        Try
            ' An encoding name the platform does not know makes GetEncoding throw; the failure is
            ' reported through ErrText and False, and no writer is opened yet.
            _Encoding = Encoding.GetEncoding(OOptions.OutputEncoding)
        Catch ex As Exception
            ErrText = "Unknown output encoding: " & OOptions.OutputEncoding
            Return False
        End Try
        Return True
    End Function

    Public Function WriteNodes(ByVal TOptions As ITransferOptions, ByVal InParser As ITransferInputParser) As Boolean Implements ITransferOutputFormatter.WriteNodes
        ' In one-file mode every element is named after TopElement; with pattern "N_{0}.txt", top
        ' ID "A100" and element ID "B200", all nodes go to N_A100.txt, otherwise this element goes
        ' to N_B200.txt.
        Dim oneFile As Boolean = _Options.OutputGeneralMode = eOutputMode.NodesAndBOMInOneFile OrElse
                                 _Options.OutputNodesMode = ITransferOutputOptions.eOutputNodeMode.AllInOneFile
        Try
            For Each element As ITransferOptions.TransferElement In InParser.ElementList
                Dim writer As StreamWriter = OpenFile(_Options.NodeFilePattern, If(oneFile, InParser.TopElement, element),
                                                      "Node", TOptions.ElementFields, _Options.NodeFieldSeparator)
                ' The section name precedes every element's record, not just the first one in a
                ' file.
                If _Options.NodeSectionName <> "" Then writer.WriteLine(_Options.NodeSectionName)
                WriteFields(writer, TOptions.ElementFields, InParser.ReadInputNodeValuesForItem(element), _Options.EnableFieldTitles,
                            _Options.NodeTitleSeparator, _Options.NodeFieldSeparator, _Options.OneFieldPerLine)
            Next
        Catch ex As Exception
            ErrText = ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Function WriteBom(ByVal TOptions As ITransferOptions, ByVal InParser As ITransferInputParser) As Boolean Implements ITransferOutputFormatter.WriteBom
        ' With OnlyNodes there is no BOM output, and this still counts as success.
        If _Options.OutputGeneralMode = eOutputMode.OnlyNodes Then Return True
        ' When nodes and BOM share one file, BOM blocks use the node pattern and TopElement, so
        ' they reach the very writer WriteNodes used and follow its records.
        Dim withNodes As Boolean = _Options.OutputGeneralMode = eOutputMode.NodesAndBOMInOneFile
        Dim oneFile As Boolean = withNodes OrElse _Options.OutputBomMode = ITransferOutputOptions.eOutputBomMode.AllInOneFile
        Try
            For Each assembly As ITransferOptions.TransferElement In InParser.UniqueAsmElementList
                Dim writer As StreamWriter = OpenFile(If(withNodes, _Options.NodeFilePattern, _Options.BomFilePattern),
                                                      If(oneFile, InParser.TopElement, assembly), "Bom", TOptions.StructureFields, _Options.BomFieldSeparator)
                If _Options.BomSectionName <> "" Then writer.WriteLine(_Options.BomSectionName)
                ' Each BOM line of the assembly becomes one record, written with the structure
                ' fields in their order.
                For Each line As List(Of ITransferOptions.TransferFieldData) In InParser.ReadInputBomValuesForItem(assembly)
                    WriteFields(writer, TOptions.StructureFields, line, _Options.EnableBomTitles,
                                _Options.BomTitleSeparator, _Options.BomFieldSeparator, _Options.OneBomFieldPerLine)
                Next
            Next
        Catch ex As Exception
            ErrText = ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Function FinalizeOuput() As Boolean Implements ITransferOutputFormatter.FinalizeOuput
        Dim ok As Boolean = True
        ' Each writer gets its own Try, so one failed Close does not stop the others; ErrText
        ' keeps only the last failure's message.
        For Each writer As StreamWriter In _Writers.Values
            Try
                writer.Close()
            Catch ex As Exception
                ErrText = ex.Message
                ok = False
            End Try
        Next
        ' Clearing both tables lets a later export on this formatter open its files again, under
        ' the DeleteExistingFiles rule, with fresh headers.
        _Writers.Clear()
        _Headers.Clear()
        Return ok
    End Function

    ''' <summary>
    ''' The file for an element: Pattern with {0} filled by its ID, under TargetPath. A file this
    ''' export has not opened yet replaces the one there, or is appended to (DeleteExistingFiles
    ''' False). An empty file gets the header line of this kind (Node or Bom) when it is enabled.
    ''' </summary>
    Private Function OpenFile(ByVal Pattern As String, ByVal Element As ITransferOptions.TransferElement, ByVal Kind As String,
                              ByVal Fields As List(Of ITransferOptions.TransferField), ByVal Separator As String) As StreamWriter
        If String.IsNullOrEmpty(Pattern) Then Throw New InvalidOperationException(Kind & " file pattern missing")
        ' A pattern without {0} yields one name for every element, so all of them share a single
        ' file.
        Dim fileName As String = Path.Combine(_Options.TargetPath, String.Format(Pattern, Element.ID))
        Dim writer As StreamWriter = Nothing
        If Not _Writers.TryGetValue(fileName, writer) Then
            ' The second argument is the append flag: with DeleteExistingFiles True an existing
            ' file is overwritten, otherwise new lines go after its content.
            writer = New StreamWriter(fileName, Not _Options.DeleteExistingFiles, _Encoding)
            _Writers.Add(fileName, writer)
            ' A file appended to with content already present counts as having both headers, so no
            ' header line lands in the middle of earlier data.
            If writer.BaseStream.Length > 0 Then _Headers.Add(fileName & "|Node") : _Headers.Add(fileName & "|Bom")
        End If
        Dim headerEnabled As Boolean = If(Kind = "Node", _Options.EnableNodeHeader, _Options.EnableBomHeader)
        ' HashSet.Add is True only the first time, so each kind's header is written once per file,
        ' even in one-file mode where Node and Bom headers both appear.
        If headerEnabled AndAlso _Headers.Add(fileName & "|" & Kind) Then
            ' The header is the field names joined by Separator, always on one line whatever the
            ' one-per-line setting.
            WriteLine(writer, Fields.Select(Function(f) f.Name), Separator, False)
        End If
        Return writer
    End Function

    ''' <summary>One record's fields in field order, each with its title when enabled.</summary>
    Private Sub WriteFields(ByVal Writer As StreamWriter, ByVal Fields As List(Of ITransferOptions.TransferField),
                            ByVal Values As List(Of ITransferOptions.TransferFieldData), ByVal Titles As Boolean,
                            ByVal TitleSeparator As String, ByVal Separator As String, ByVal OnePerLine As Boolean)
        ' Values are matched to fields by FieldID, as numbered by InitLists; a field with no value
        ' gives an empty text but keeps its place, and with titles on, name "Weight",
        ' TitleSeparator "=" and value "2.5" give "Weight=2.5".
        Dim texts As IEnumerable(Of String) = Fields.Select(
            Function(f) If(Titles, f.Name & TitleSeparator, "") & Values.Where(Function(v) v.FieldID = f.FieldID).Select(Function(v) v.OutValue).FirstOrDefault())
        WriteLine(Writer, texts, Separator, OnePerLine)
    End Sub

    ''' <summary>Fields joined by Separator on one line, or each on a line of its own.</summary>
    Private Sub WriteLine(ByVal Writer As StreamWriter, ByVal Texts As IEnumerable(Of String), ByVal Separator As String, ByVal OnePerLine As Boolean)
        ' With trailing separators on, "a" and "b" joined by "|" give "a|b|" on one line, or "a|"
        ' and "b|" when each field has its own line.
        Dim trailing As String = If(_Options.DoTrailingSeparators, Separator, "")
        If OnePerLine Then
            For Each text As String In Texts
                Writer.WriteLine(text & trailing)
            Next
        Else
            Writer.WriteLine(String.Join(Separator, Texts) & trailing)
        End If
    End Sub

End Class
