Imports eOutputMode = VALRETIA.Framework.Interfaces.ITransferOutputOptions.eOutputMode
Imports eOutputNodeMode = VALRETIA.Framework.Interfaces.ITransferOutputOptions.eOutputNodeMode
Imports eOutputBomMode = VALRETIA.Framework.Interfaces.ITransferOutputOptions.eOutputBomMode

''' <summary>TransferOutputFormatter on the sample assembly, read by SEModelParser.</summary>
Public Class FormatterTests

    Private ReadOnly _Target As String = NewFolder()
    ''' <summary>
    ''' Node fields are NODE.id and FILE.name; BOM fields are BL.id and BL.quantity. That is why
    ''' node lines look like P-1|bolt.par and BOM lines like S-1|1.
    ''' </summary>
    Private ReadOnly _Parser As SEModelParser = Parse(Options({Fld("NODE", "id"), Fld("FILE", "name")}, {Fld("BL", "id"), Fld("BL", "quantity")}),
                                                      SampleAssembly(NewFolder()))

    Private Function OutOptions(ByVal Mode As eOutputMode, Optional ByVal Nodes As eOutputNodeMode = eOutputNodeMode.AllInOneFile,
                                Optional ByVal Bom As eOutputBomMode = eOutputBomMode.AllInOneFile) As OutputOptions
        ' Both patterns take the ID of the element or assembly at {0}, so the top level gives
        ' nodes_A-100.txt. No separators are set, so the default '|' seen in the outputs applies.
        Return New OutputOptions With {.TargetPath = _Target, .OutputGeneralMode = Mode, .OutputNodesMode = Nodes, .OutputBomMode = Bom,
                                       .NodeFilePattern = "nodes_{0}.txt", .BomFilePattern = "bom_{0}.txt"}
    End Function

    ''' <summary>Exports as the add-in does; returns whether every step succeeded.</summary>
    Private Function Export(ByVal Opts As OutputOptions, Optional ByVal Formatter As TransferOutputFormatter = Nothing) As Boolean
        ' A formatter passed in by the caller lets a test read ErrText after the export.
        Formatter = If(Formatter, New TransferOutputFormatter)
        ' AndAlso stops at the first failing step, so a failed InitOutput writes neither nodes nor
        ' BOM.
        Dim ok As Boolean = Formatter.InitOutput(Opts, _Parser) AndAlso Formatter.WriteNodes(_Parser.TConfig, _Parser) AndAlso Formatter.WriteBom(_Parser.TConfig, _Parser)
        ' FinalizeOuput is called first so that it runs even after a failed step. The result is
        ' True only when it and every earlier step succeeded.
        Return Formatter.FinalizeOuput() AndAlso ok
    End Function

    Private Function Files() As String()
        Return Directory.GetFiles(_Target).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Private Function Lines(ByVal Name As String) As String()
        Return File.ReadAllLines(Path.Combine(_Target, Name))
    End Function

    <Fact>
    Public Sub SeparateNodesAndBom_OneFilePerElementAndPerAssembly()
        Assert.True(Export(OutOptions(eOutputMode.SeparateNodesAndBOM, eOutputNodeMode.SeparateEachElement, eOutputBomMode.SeparateEachBomLevel)))

        ' SeparateEachElement gives one nodes file per element: A-100, S-1, P-1, P-2 and P-3.
        ' SeparateEachBomLevel gives one BOM file per assembly: A-100 and S-1.
        Assert.Equal({"bom_A-100.txt", "bom_S-1.txt", "nodes_A-100.txt", "nodes_P-1.txt", "nodes_P-2.txt", "nodes_P-3.txt", "nodes_S-1.txt"}, Files())
        Assert.Equal({"P-1|bolt.par"}, Lines("nodes_P-1.txt"))
        ' The A-100 level lists its direct children. P-3 carries a non-whole quantity, 2.5.
        Assert.Equal({"S-1|1", "P-1|1", "P-2|1", "P-3|2.5"}, Lines("bom_A-100.txt"))
        Assert.Equal({"P-1|2"}, Lines("bom_S-1.txt"))
    End Sub

    <Fact>
    Public Sub AllInOneFile_WithHeadersSectionsTitlesOneFieldPerLineAndTrailingSeparators()
        Dim opts As OutputOptions = OutOptions(eOutputMode.SeparateNodesAndBOM)
        opts.EnableNodeHeader = True : opts.NodeSectionName = "[NODE]" : opts.EnableFieldTitles = True : opts.NodeTitleSeparator = "="
        opts.NodeFieldSeparator = ";" : opts.DoTrailingSeparators = True
        opts.EnableBomHeader = True : opts.BomSectionName = "[BOM]" : opts.EnableBomTitles = True : opts.BomTitleSeparator = ":" : opts.OneBomFieldPerLine = True

        Assert.True(Export(opts))

        Assert.Equal({"bom_A-100.txt", "nodes_A-100.txt"}, Files())
        ' The first line holds the titles, ending in the trailing separator. Each node then
        ' follows its section name, with '=' joining title and value. The expected 11 lines are 1
        ' title line plus 5 nodes of 2 lines each.
        Assert.Equal({"id;name;", "[NODE]", "id=A-100;name=top.asm;", "[NODE]", "id=S-1;name=sub.asm;"}, Lines("nodes_A-100.txt").Take(5))
        Assert.Equal(11, Lines("nodes_A-100.txt").Length)
        ' The BOM separator stays the default '|'. OneBomFieldPerLine puts every field, with its
        ' trailing separator, on its own line after the [BOM] section line.
        Assert.Equal({"id|quantity|", "[BOM]", "id:S-1|", "quantity:1|"}, Lines("bom_A-100.txt").Take(4))
        ' The last BOM record, three lines long, is P-1 at quantity 2.
        Assert.Equal({"[BOM]", "id:P-1|", "quantity:2|"}, Lines("bom_A-100.txt").Skip(10))
    End Sub

    <Fact>
    Public Sub NodesAndBomInOneFile_WritesTheBomAfterTheNodes()
        Assert.True(Export(OutOptions(eOutputMode.NodesAndBOMInOneFile, eOutputNodeMode.SeparateEachElement, eOutputBomMode.SeparateEachBomLevel)))

        Assert.Equal({"nodes_A-100.txt"}, Files())
        ' Only the nodes file is written, so the separate-file modes have no effect. The five node
        ' lines come first, then the A-100 BOM level, then the S-1 level.
        Assert.Equal({"A-100|top.asm", "S-1|sub.asm", "P-1|bolt.par", "P-2|plate.psm", "P-3|paint.par", "S-1|1", "P-1|1", "P-2|1", "P-3|2.5", "P-1|2"},
                     Lines("nodes_A-100.txt"))
    End Sub

    <Fact>
    Public Sub OnlyNodes_WritesNoBom()
        Assert.True(Export(OutOptions(eOutputMode.OnlyNodes)))

        Assert.Equal({"nodes_A-100.txt"}, Files())
        ' One line per node, with no header and no BOM file.
        Assert.Equal(5, Lines("nodes_A-100.txt").Length)
    End Sub

    <Fact>
    Public Sub Encoding_IsTakenByName()
        Dim opts As OutputOptions = OutOptions(eOutputMode.OnlyNodes)
        opts.OutputEncoding = "ISO-8859-1"
        opts.NodeSectionName = "Teil-Ä"

        Assert.True(Export(opts))

        ' "Teil-Ä" is 6 characters and ISO-8859-1 stores one byte each. The file must therefore
        ' start with exactly these 6 bytes, which also rules out a byte-order mark ahead of them.
        Assert.Equal(Text.Encoding.GetEncoding("ISO-8859-1").GetBytes("Teil-Ä"), File.ReadAllBytes(Path.Combine(_Target, "nodes_A-100.txt")).Take(6))
    End Sub

    <Fact>
    Public Sub DeleteExistingFiles_ReplacesOrAppends()
        Dim opts As OutputOptions = OutOptions(eOutputMode.OnlyNodes)
        opts.EnableNodeHeader = True
        Assert.True(Export(opts))
        Assert.True(Export(opts))
        ' 1 header line plus 5 nodes. The second export replaced the file instead of adding to it.
        Assert.Equal(6, Lines("nodes_A-100.txt").Length)

        opts.DeleteExistingFiles = False
        Assert.True(Export(opts))

        ' Appending adds the 5 node lines but no second header: 6 + 5 = 11, and the header occurs
        ' once.
        Assert.Equal(11, Lines("nodes_A-100.txt").Length)
        Assert.Equal(1, Lines("nodes_A-100.txt").Count(Function(l) l = "id|name"))
    End Sub

    <Fact>
    Public Sub Failures_SetErrText()
        Dim formatter As New TransferOutputFormatter
        Dim opts As OutputOptions = OutOptions(eOutputMode.OnlyNodes)
        ' An encoding name that is not known must fail, and ErrText must name it.
        opts.OutputEncoding = "no-such-encoding"
        Assert.False(Export(opts, formatter))
        Assert.Contains("no-such-encoding", formatter.ErrText)

        formatter = New TransferOutputFormatter
        opts = OutOptions(eOutputMode.SeparateNodesAndBOM)
        ' An empty BOM pattern fails in SeparateNodesAndBOM, where a BOM file is needed.
        opts.BomFilePattern = ""
        Assert.False(Export(opts, formatter))
        Assert.Contains("Bom file pattern", formatter.ErrText)

        formatter = New TransferOutputFormatter
        ' opts still carries the empty BOM pattern from the step before. This step therefore only
        ' checks that some error text is set.
        opts.TargetPath = Path.Combine(_Target, "gone")
        Assert.False(Export(opts, formatter))
        Assert.NotEqual("", formatter.ErrText)
    End Sub

End Class
