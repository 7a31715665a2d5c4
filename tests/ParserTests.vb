''' <summary>SEModelParser and SETransferElement on stand-in models.</summary>
Public Class ParserTests

    <Fact>
    Public Sub Assembly_GivesElementsBomQuantitiesAndNodeValues()
        ' The structure fields give each BOM line six columns in this order: parent ID, child ID,
        ' quantity, unit with "pcs" as its format, the child's Revision property and the parent's
        ' file name. The CONST field carries only its format text "X".
        Dim opts As TransferOptions = Options(
            {Fld("NODE", "id"), Fld("NODE", "rev"), Fld("FILE", "name"), Fld("CPROP", "Finish"), Fld("MAT", "name"),
             Fld("MAT", "thickness"), Fld("MAT", "smplate"), Fld("CONST", "", "", "X")},
            {Fld("PARENT", "id"), Fld("BL", "id"), Fld("BL", "quantity"), Fld("BL", "uom", "uom", "pcs"),
             Fld("BL.PROP", "Revision"), Fld("PARENT.FILE", "name")})
        ' SampleAssembly writes every part and subassembly into the same fresh folder, so the
        ' parser can find each referenced file next to top.asm.
        Dim parser As SEModelParser = Parse(opts, SampleAssembly(NewFolder()))

        ' ref.par (P-4) is absent because its occurrence is marked NoBom. The bolt P-1 appears
        ' once, although both top.asm and sub.asm use it.
        Assert.Equal({"A-100", "P-1", "P-2", "P-3", "S-1"}, parser.ElementList.Select(Function(e) e.ID).OrderBy(Function(id) id))
        ' Assemblies come in walk order, top first, and are not sorted.
        Assert.Equal({"A-100", "S-1"}, parser.UniqueAsmElementList.Select(Function(e) e.ID))
        Assert.Equal("B", Element(parser, "A-100").Rev)
        ' An assembly has no finish, material, thickness or sheet-metal gage, so those columns
        ' read empty. The CONST column still yields its format text "X".
        Assert.Equal({"A-100", "B", "top.asm", "", "", "", "", "X"}, NodeValues(parser, "A-100"))
        Assert.Equal({"P-1", "0", "bolt.par", "zinc", "Steel", "", "", "X"}, NodeValues(parser, "P-1"))
        ' A Thickness of 0.0015 in the model is expected as "1.5", a factor of 1000. The smplate
        ' column echoes the Gage line "Alu 1.5".
        Assert.Equal({"P-2", "1", "plate.psm", "", "Alu", "1.5", "Alu 1.5", "X"}, NodeValues(parser, "P-2"))
        ' Occurrences without their own values get quantity 1 and the "pcs" format as unit. The
        ' paint occurrence's Quantity=2.5 and Unit=l take precedence over those defaults.
        Assert.Equal({"A-100|S-1|1|pcs|A|top.asm", "A-100|P-1|1|pcs|0|top.asm", "A-100|P-2|1|pcs|1|top.asm", "A-100|P-3|2.5|l|0|top.asm"},
                     BomLines(parser, "A-100"))
        ' The two bolt occurrences in sub.asm merge into one line with quantity 2.
        Assert.Equal({"S-1|P-1|2|pcs|0|sub.asm"}, BomLines(parser, "S-1"))
        ' The second argument prints ErrText in the failure message.
        Assert.True(String.IsNullOrEmpty(parser.ErrText), parser.ErrText)

        ' A second read adds the top element again, which fails and is reported.
        Assert.False(parser.ReadInputItems())
        Assert.False(String.IsNullOrEmpty(parser.ErrText))
    End Sub

    <Fact>
    Public Sub FormatRules_DoubleDateUomTranslateAndUnknownType()
        Dim file As String = WriteModel(NewFolder(), "p.par", "P-9", "0", "Custom.Weight=12.5", "Custom.Finish=zinc",
                                        "SummaryInformation.Creation Date=2024-03-05")
        ' Expected mapping by field: "double" with no format gives "12.5", and "Double" with
        ' "0.00" gives "12.50", so the type is matched regardless of case. "date" with no format
        ' gives "20240305", and with "dd.MM.yyyy" gives "05.03.2024". "uom" on the missing Unit
        ' gives its default "pcs", but on Finish keeps "zinc". The "translate" table maps zinc to
        ' ZN. The file name "p" has no key in its table and stays "p". The "{0}" in the NODE
        ' format receives the ID.
        Dim opts As TransferOptions = Options(
            {Fld("CPROP", "Weight", "double"), Fld("CPROP", "Weight", "Double", "0.00"), Fld("PROP", "CreationDate", "date"),
             Fld("PROP", "CreationDate", "date", "dd.MM.yyyy"), Fld("CPROP", "Unit", "uom", "pcs"), Fld("CPROP", "Finish", "uom", "pcs"),
             Fld("CPROP", "Finish", "translate", "zinc=ZN;paint=PT"), Fld("FILE", "namewithoutextension", "TRANSLATE", "zinc=ZN"),
             Fld("NODE", "id", "", "ART-{0}"), Fld("CPROP", "Finish", "bogus")})
        Dim parser As SEModelParser = Parse(opts, file)

        Assert.Equal({"12.5", "12.50", "20240305", "05.03.2024", "pcs", "zinc", "ZN", "p", "ART-P-9", ""}, NodeValues(parser, "P-9"))
        ' An unknown source type yields an empty value and is recorded on the element's own
        ' ErrorText, not in the parser's ErrText.
        Assert.Contains("bogus", CType(Element(parser, "P-9"), SETransferElement).ErrorText)
    End Sub

    <Fact>
    Public Sub UnknownSourceName_EndsInErrText()
        Dim opts As TransferOptions = Options({Fld("FILE", "nosuchname")})
        ' Index 1 is the Revision ID field that Options always adds second.
        opts.IDFields(1) = Fld("PROP", "NoSuchRevision")
        Dim parser As SEModelParser = Parse(opts, WriteModel(NewFolder(), "p.par", "P-9", "0"))

        ' An unknown FILE name still produces a column, left empty.
        Assert.Equal({""}, NodeValues(parser, "P-9"))
        Assert.Contains("nosuchname", parser.ErrText)
        ' A revision ID field naming a property the model lacks gives an empty Rev.
        Assert.Equal("", Element(parser, "P-9").Rev)
    End Sub

    <Theory>
    <InlineData("gone.par")>
    <InlineData("gone.asm")>
    Public Sub MissingReferencedFile_EndsInErrText(ByVal Missing As String)
        ' The referenced file is never written, so it cannot be opened.
        Dim file As String = WriteModel(NewFolder(), "top.asm", "A-1", "0", "Occurrence=" & Missing)

        ' ExpectOk:=False makes Parse assert that ReadInputItems returns False.
        Dim parser As SEModelParser = Parse(Options({Fld("NODE", "id")}), file, ExpectOk:=False)

        Assert.Contains(Missing, parser.ErrText)
    End Sub

    <Fact>
    Public Sub SubassemblyLeftOutOfBom_IsNotWalked()
        Dim folder As String = NewFolder()
        WriteModel(folder, "motor.asm", "M-1", "0", "Occurrence=rotor.par")
        WriteModel(folder, "rotor.par", "R-1", "0")
        WriteModel(folder, "impeller.par", "P-1", "0")
        WriteModel(folder, "bracket.psm", "P-2", "0")
        ' motor.asm is marked NoBom, so neither it nor its rotor.par should be read.
        Dim file As String = WriteModel(folder, "top.asm", "T-2", "0", "Occurrence=impeller.par", "Occurrence=motor.asm;NoBom", "Occurrence=bracket.psm")

        Dim parser As SEModelParser = Parse(Options({Fld("NODE", "id")}, {Fld("BL", "id")}), file)

        Assert.Equal({"P-1", "P-2", "T-2"}, parser.ElementList.Select(Function(e) e.ID).OrderBy(Function(id) id))
        Assert.Equal({"P-1", "P-2"}, BomLines(parser, "T-2"))
        Assert.True(String.IsNullOrEmpty(parser.ErrText), parser.ErrText)

        ' Walked twice, bottom-up: the unique list holds the top once and no left-out subassembly.
        Dim tree As New SEAsmTree With {.FollowOccurrences = True, .UniqueAssembliesTopDown = False}
        ' The document is opened directly, bypassing the parser, to exercise SEAsmTree on its own.
        Dim top = CType(New SolidEdgeFramework_VALRETIA.Application().OpenDocument(file), SolidEdgeAssembly_VALRETIA.AssemblyDocument)
        tree.TraverseOccurrenceTree(top)
        ' The second traversal of the same top document must not add a duplicate unique-assembly
        ' node.
        tree.TraverseOccurrenceTree(top)
        ' Although FollowOccurrences is set, motor.asm is not listed because its occurrence is
        ' NoBom.
        Assert.Equal({file}, tree.UniqueAsmNodes.Select(Function(n) n.OccElement.OccFullFileName))
    End Sub

    <Fact>
    Public Sub StandardPropertyNotInModel_ReadsEmpty()
        Dim file As String = Path.Combine(NewFolder(), "p.par")
        ' The file is written by hand, without WriteModel, so it carries no Revision line at all.
        IO.File.WriteAllLines(file, {"ProjectInformation.Document Number=P-7"})

        Dim parser As SEModelParser = Parse(Options({Fld("PROP", "Author")}), file)

        Assert.Equal("", Element(parser, "P-7").Rev)
        Assert.Equal({""}, NodeValues(parser, "P-7"))
        Assert.True(String.IsNullOrEmpty(parser.ErrText), parser.ErrText)
    End Sub

End Class
