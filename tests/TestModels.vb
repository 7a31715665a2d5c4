Imports System.Globalization

' The tests share the add-in's static state, the per-user file and WinForms: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Helpers: stand-in model files, field definitions, global preferences and a parsed model.</summary>
Friend Module TestModels

    Friend Function NewFolder() As String
        ' The "N" GUID format gives 32 hex digits without hyphens, so each call gets its own
        ' folder. Nothing here deletes it afterwards.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "erp-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Writes a stand-in model file with its document number and revision.</summary>
    Friend Function WriteModel(ByVal Folder As String, ByVal Name As String, ByVal Number As String, ByVal Revision As String, ByVal ParamArray Lines() As String) As String
        Dim file As String = Path.Combine(Folder, Name)
        ' The document number and revision always come first, followed by the extra key=value
        ' lines. Occurrence lines name a file in the same folder, with optional ";"-separated
        ' parts such as Quantity, Unit and NoBom.
        IO.File.WriteAllLines(file, {"ProjectInformation.Document Number=" & Number, "ProjectInformation.Revision=" & Revision}.Concat(Lines))
        Return file
    End Function

    ''' <summary>top.asm: sub.asm (bolt twice), bolt, sheet-metal plate, non-graphic paint, ref left out of the BOM.</summary>
    Friend Function SampleAssembly(ByVal Folder As String) As String
        ' Listing bolt.par twice is what produces the quantity 2 on S-1's BOM line.
        WriteModel(Folder, "sub.asm", "S-1", "A", "Occurrence=bolt.par", "Occurrence=bolt.par")
        WriteModel(Folder, "bolt.par", "P-1", "0", "Material=Steel", "Custom.Finish=zinc")
        WriteModel(Folder, "plate.psm", "P-2", "1", "Material=Alu", "Thickness=0.0015", "Gage=Alu 1.5")
        ' paint.par gets no material or custom lines, so its only non-default data comes from its
        ' occurrence in top.asm.
        WriteModel(Folder, "paint.par", "P-3", "0")
        ' ref.par is written so that the left-out occurrence refers to a real file, not a missing
        ' one.
        WriteModel(Folder, "ref.par", "P-4", "0")
        ' The occurrence order here is the order ParserTests expects for the BOM lines of A-100.
        Return WriteModel(Folder, "top.asm", "A-100", "B", "Occurrence=sub.asm", "Occurrence=bolt.par", "Occurrence=plate.psm",
                          "Occurrence=paint.par;Quantity=2.5;Unit=l", "Occurrence=ref.par;NoBom")
    End Function

    Friend Function Fld(ByVal Element As String, ByVal Name As String, Optional ByVal Type As String = "", Optional ByVal Format As String = "") As ITransferOptions.TransferField
        ' Name copies SourceName. TargetFormat serves, depending on the type, as format pattern,
        ' default unit, translation table, constant text or "{0}" template.
        Return New ITransferOptions.TransferField With {.SourceElement = Element, .SourceName = Name, .SourceType = Type, .TargetFormat = Format, .Name = Name}
    End Function

    Friend Function Options(ByVal ElementFields As ITransferOptions.TransferField(), Optional ByVal StructureFields As ITransferOptions.TransferField() = Nothing) As TransferOptions
        Dim opts As New TransferOptions
        ' The ID fields are always DocumentNumber then Revision, so tests can replace IDFields(1)
        ' to change how Rev is read.
        opts.IDFields.AddRange({Fld("PROP", "DocumentNumber"), Fld("PROP", "Revision")})
        opts.ElementFields.AddRange(ElementFields)
        ' When StructureFields is omitted, the list stays empty and no BOM columns are defined.
        If StructureFields IsNot Nothing Then opts.StructureFields.AddRange(StructureFields)
        Return opts
    End Function

    ''' <summary>Parses a model file as the add-in does, checking ReadInputItems' result.</summary>
    Friend Function Parse(ByVal Opts As TransferOptions, ByVal File As String, Optional ByVal ExpectOk As Boolean = True) As SEModelParser
        ' Each parse uses a new application object, so no opened documents are shared between
        ' calls.
        Dim app As New SolidEdgeFramework_VALRETIA.Application
        Dim parser As New SEModelParser(Opts)
        ' InvariantCulture keeps number and date output such as "12.50" independent of the
        ' machine's culture. TopElement must be set before ReadInputItems walks the model.
        parser.TopElement = New SETransferElement(app.OpenDocument(File), Opts, CultureInfo.InvariantCulture)
        Assert.Equal(ExpectOk, parser.ReadInputItems())
        Return parser
    End Function

    Friend Function Element(ByVal Parser As SEModelParser, ByVal ID As String) As ITransferOptions.TransferElement
        ' Single fails if the ID is missing or appears more than once, so each lookup also checks
        ' that elements are not duplicated.
        Return Parser.ElementList.Single(Function(e) e.ID = ID)
    End Function

    Friend Function NodeValues(ByVal Parser As SEModelParser, ByVal ID As String) As String()
        ' The values come out in ElementFields order, one per field, including empty ones.
        Return Parser.ReadInputNodeValuesForItem(Element(Parser, ID)).Select(Function(v) v.OutValue).ToArray()
    End Function

    Friend Function BomLines(ByVal Parser As SEModelParser, ByVal ID As String) As String()
        ' Each BOM line becomes its StructureFields values joined by "|", which lets tests compare
        ' whole lines as strings.
        Return Parser.ReadInputBomValuesForItem(Element(Parser, ID)).Select(Function(l) String.Join("|", l.Select(Function(v) v.OutValue))).ToArray()
    End Function

    ''' <summary>Global preferences: two ID fields, node fields, BOM fields, files under TargetPath.</summary>
    Friend Function GlobalXml(ByVal TargetPath As String, Optional ByVal ElementFields As Boolean = True, Optional ByVal StructureFields As Boolean = True) As XElement
        ' Embedding Nothing in an XML literal adds no node, so a False flag leaves ElementFields
        ' or StructureFields present but empty. Only the element fields carry a Name.
        Return <ExpERP>
                   <OutputOptions>
                       <TargetPath><%= TargetPath %></TargetPath>
                       <OutputGeneralMode>SeparateNodesAndBOM</OutputGeneralMode>
                       <OutputNodesMode>AllInOneFile</OutputNodesMode>
                       <OutputBomMode>AllInOneFile</OutputBomMode>
                       <ShowReadyMessage>False</ShowReadyMessage>
                       <NodeFilePattern>nodes_{0}.txt</NodeFilePattern>
                       <BomFilePattern>bom_{0}.txt</BomFilePattern>
                       <NodeFieldSeparator>;</NodeFieldSeparator>
                   </OutputOptions>
                   <TransferOptions>
                       <IDFields>
                           <TransferField><SourceElement>PROP</SourceElement><SourceName>DocumentNumber</SourceName></TransferField>
                           <TransferField><SourceElement>PROP</SourceElement><SourceName>Revision</SourceName></TransferField>
                       </IDFields>
                       <ElementFields>
                           <%= If(ElementFields, <TransferField><Name>ID</Name><SourceElement>NODE</SourceElement><SourceName>id</SourceName></TransferField>, Nothing) %>
                           <%= If(ElementFields, <TransferField><Name>Material</Name><SourceElement>MAT</SourceElement><SourceName>name</SourceName></TransferField>, Nothing) %>
                       </ElementFields>
                       <StructureFields>
                           <%= If(StructureFields, <TransferField><SourceElement>PARENT</SourceElement><SourceName>id</SourceName></TransferField>, Nothing) %>
                           <%= If(StructureFields, <TransferField><SourceElement>BL</SourceElement><SourceName>id</SourceName></TransferField>, Nothing) %>
                           <%= If(StructureFields, <TransferField><SourceElement>BL</SourceElement><SourceName>quantity</SourceName></TransferField>, Nothing) %>
                       </StructureFields>
                   </TransferOptions>
               </ExpERP>
    End Function

End Module
