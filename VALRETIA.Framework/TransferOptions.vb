Imports System.ComponentModel

''' <summary>
''' The transfer options of the global preferences: the fields written for each node, for each BOM
''' line, and the two fields that give an element its ID and its Rev.
''' </summary>
Public Class TransferOptions
    Implements ITransferOptions

    <Description("Fields written for each element (node)")>
    Public Property ElementFields As New List(Of ITransferOptions.TransferField) Implements ITransferOptions.ElementFields

    <Description("Fields written for each BOM line (structure)")>
    Public Property StructureFields As New List(Of ITransferOptions.TransferField) Implements ITransferOptions.StructureFields

    <Description("IDFields(0) gives an element's ID, IDFields(1) its Rev")>
    Public Property IDFields As New List(Of ITransferOptions.TransferField)

    ''' <summary>
    ''' Numbers every field, checks its source element and type against the lists the parser
    ''' allows, and fills the Translator of TRANSLATE fields. Returns "" or one line per fault.
    ''' </summary>
    Public Function InitLists(ByVal ValidNodeElements As List(Of String), ByVal ValidBOMElements As List(Of String), ByVal ValidSourceTypes As List(Of String)) As String Implements ITransferOptions.InitLists
        Dim faults As New List(Of String)
        Dim fieldID As Integer = 0
        If IDFields.Count < 2 Then faults.Add("Two ID fields (ID and Rev) are needed")
        For Each fieldList As List(Of ITransferOptions.TransferField) In {IDFields, ElementFields, StructureFields}
            Dim validElements As List(Of String) = If(fieldList Is StructureFields, ValidBOMElements, ValidNodeElements)
            For Each fld As ITransferOptions.TransferField In fieldList
                fieldID += 1
                fld.FieldID = fieldID
                Dim sourceType As String = If(fld.SourceType = "", "STRING", fld.SourceType)
                If Not ContainsText(validElements, fld.SourceElement) Then faults.Add("Unknown source element: " & fld.ToString)
                If Not ContainsText(ValidSourceTypes, sourceType) Then faults.Add("Unknown source type: " & fld.ToString)
                fld.Translator = Nothing
                If sourceType.Equals("TRANSLATE", StringComparison.OrdinalIgnoreCase) Then
                    fld.Translator = New Dictionary(Of String, String)
                    For Each pair As String In fld.TargetFormat.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim eq As Integer = pair.IndexOf("="c)
                        If eq < 0 Then
                            faults.Add("Translation without '=' (" & pair & "): " & fld.ToString)
                        Else
                            fld.Translator(pair.Substring(0, eq)) = pair.Substring(eq + 1)
                        End If
                    Next
                End If
            Next
        Next
        Return String.Join(vbNewLine, faults)
    End Function

    Private Shared Function ContainsText(ByVal List As List(Of String), ByVal Text As String) As Boolean
        Return List.Any(Function(s) String.Equals(s, Text, StringComparison.OrdinalIgnoreCase))
    End Function

End Class
