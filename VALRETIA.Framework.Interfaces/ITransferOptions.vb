Imports System.ComponentModel

''' <summary>
''' Main interface for basic options. Specific options are usually stored in MySettings 
''' </summary>
''' <remarks></remarks>
Public Interface ITransferOptions

    ''' <summary>
    ''' List of fields for the nodes (technical element description)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ElementFields As List(Of TransferField)
    ''' <summary>
    ''' List of fields for the BOM (technical structure description)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property StructureFields As List(Of TransferField)


    ''' <summary>
    ''' Called by transfer handler to actually create the fields, input definition (base properties) vs. output definition (fields)
    ''' </summary>
    ''' <param name="ValidNodeElements"></param>
    ''' <param name="ValidBOMElements"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function InitLists(ByVal ValidNodeElements As List(Of String), ByVal ValidBOMElements As List(Of String), ByVal ValidSourceTypes As List(Of String)) As String


    ''' <summary>
    ''' Common defintion for an element of any type (source defined)
    ''' </summary>
    ''' <remarks></remarks>
    Class TransferElement

        ''' <summary>
        ''' KEY
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Key As String = ""
        ''' <summary>
        ''' separate ID (not used now in general, only if requested) - NOT the Key
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ID As String = ""
        ''' <summary>
        ''' Separate Revision (not used now in general, only if requested)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Rev As String = ""

        ''' <summary>
        ''' This is an assembly/master part
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property HasBom As Boolean = False

    End Class

    ''' <summary>
    ''' Source field definition (defined by source in SourceProperties)
    ''' </summary>
    ''' <remarks></remarks>
    Class SourceField
        ''' <summary>
        ''' Category and Description are read by property grids to group and explain these
        ''' fields. All three source values start as empty strings, not Nothing.
        ''' </summary>
        <Description("Element in source (valid values depend on source)")>
        <Category("Source")>
        Public Property SourceElement As String = ""
        <Category("Source")>
        <Description("Field name in Element (valid values depend on source)")>
        Public Property SourceName As String = ""
        ''' <summary>
        ''' This is a free string. Nothing here checks it against the listed type names.
        ''' </summary>
        <Description("Type of source data (String, Boolean, Date, Double, ...)")>
        <Category("Source")>
        Public Property SourceType As String = ""
    End Class

    ''' <summary>
    ''' Transfer fields derieved from SourceFields but contain the same values as those based on the specific settings
    ''' </summary>
    ''' <remarks></remarks>
    Class TransferField
        Inherits SourceField

        ''' <summary>
        ''' Unique Field ID (auto created)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Browsable(False)>
        Public Property FieldID As Integer

        ''' <summary>
        ''' Unique name (this is used as tag in the output files)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Category("Field")>
        <Description("Name (used as title in output if 'EnableFieldTitles' is True")>
        Public Property Name As String = ""
        <Category("Field")>
        <Description("Description for use (admin)")>
        Public Property Description As String = ""
        ''' <summary>
        ''' Target format for writing the item (default="")
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Category("Target")>
        <Description("Format string for output in files")>
        Public Property TargetFormat As String = ""

        ''' <summary>
        ''' This has no initializer, so it stays Nothing until assigned. Browsable(False) keeps
        ''' it out of property grids, as it does FieldID.
        ''' </summary>
        <Browsable(False)>
        Public Property Translator As Dictionary(Of String, String)

        ''' <summary>
        ''' VB drops the implicit parameterless constructor once another one is declared. This
        ''' line keeps New TransferField() working.
        ''' </summary>
        Sub New()
        End Sub

        ''' <summary>
        ''' Only the three source values are copied. FieldID stays 0, Name, Description and
        ''' TargetFormat stay empty, and Translator stays Nothing. A Nothing SrcField throws
        ''' NullReferenceException on the first access.
        ''' </summary>
        Sub New(ByVal SrcField As SourceField)
            Me.New()
            Me.SourceElement = SrcField.SourceElement
            Me.SourceName = SrcField.SourceName
            Me.SourceType = SrcField.SourceType
        End Sub

        Public Overrides Function ToString() As String
            ' Example: FieldID 3, Name "Len", SourceElement "Part", SourceName "Length",
            ' SourceType "Double" gives "(3)Len from Part.Length(Double)".
            Return String.Format("({0}){1} from {2}.{3}({4})", FieldID, Name, SourceElement, SourceName, SourceType)
        End Function

    End Class

    ''' <summary>
    ''' Definition of a transfer field value
    ''' </summary>
    ''' <remarks></remarks>
    Class TransferFieldData

        ''' <summary>
        ''' This matches a TransferField.FieldID, which ties the value to its field definition.
        ''' Two fields that share an ID cannot be told apart through this value.
        ''' </summary>
        Public Property FieldID As Integer
        ''' <summary>
        ''' InValue and OutValue both start as empty strings, not Nothing.
        ''' </summary>
        Public Property InValue As String = ""
        Public Property OutValue As String = ""

        Public Overrides Function ToString() As String
            ' Only OutValue is shown, never InValue. Example: FieldID 7 with OutValue "12.5"
            ' gives "(7) 12.5".
            Return "(" & FieldID & ") " & OutValue
        End Function
    End Class


End Interface
