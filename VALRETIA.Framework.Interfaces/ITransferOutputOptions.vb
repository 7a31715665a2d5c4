' Declares the settings an output formatter is given through InitOutput: target path, encoding,
' which files are written and how, file name patterns, and per-section header, title and separator
' options. Node and BOM output each get a parallel set of the same options.
Imports System.ComponentModel

Public Interface ITransferOutputOptions

    Property TargetPath As String

    Property OutputGeneralMode As eOutputMode
    Property OutputEncoding As String
    Property OutputNodesMode As eOutputNodeMode
    Property OutputBomMode As eOutputBomMode

    Property DeleteExistingFiles As Boolean
    Property ShowReadyMessage As Boolean

    ''' <summary>
    ''' The Description attributes on these values come from System.ComponentModel, so a designer or
    ''' property grid can show readable text for each mode.
    ''' </summary>
    Enum eOutputMode
        <Description("Only output of top assembly and the assembled parts/subassemblies (nodes) information")>
        OnlyNodes
        <Description("Output one file with information of all nodes (parts and assemblies) and the BOM structure")>
        NodesAndBOMInOneFile
        <Description("Output nodes (parts and assemblies) and BOM structure in separate files")>
        SeparateNodesAndBOM
    End Enum

    ''' <summary>
    ''' Only the node or BOM split mode that matches the chosen general mode is meaningful.
    ''' </summary>
    Enum eOutputNodeMode
        AllInOneFile
        SeparateEachElement
    End Enum

    Enum eOutputBomMode
        AllInOneFile
        SeparateEachBomLevel
    End Enum


    ''' <summary>
    ''' Format for output files 
    ''' </summary>
    ''' <remarks></remarks>
    Property DoTrailingSeparators As Boolean

    Property NodeFilePattern As String
    Property BomFilePattern As String

    Property NodeSectionName As String
    Property EnableNodeHeader As Boolean
    Property EnableFieldTitles As Boolean
    Property OneFieldPerLine As Boolean

    Property NodeFieldSeparator As String
    Property NodeTitleSeparator As String

    ''' <summary>
    ''' These BOM settings mirror the node settings above one for one.
    ''' </summary>
    Property BomSectionName As String
    Property EnableBomHeader As Boolean
    Property EnableBomTitles As Boolean
    Property OneBomFieldPerLine As Boolean

    Property BomFieldSeparator As String
    Property BomTitleSeparator As String


End Interface
