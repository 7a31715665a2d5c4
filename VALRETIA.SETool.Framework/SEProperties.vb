Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdge.Basic

    ''' <summary>Reads a document's properties from its property sets.</summary>
    Public Class SEProperties
        ''' <summary>
        ''' Keys into Doc.Properties; the property table maps each property number to one of these
        ''' sets, or to "MechanicalModeling" for the material.
        ''' </summary>
        Private Const SummarySet As String = "SummaryInformation"
        Private Const DocSummarySet As String = "DocumentSummaryInformation"
        Private Const ExtendedSet As String = "ExtendedSummaryInformation"
        Private Const ProjectSet As String = "ProjectInformation"
        Private Const CustomSet As String = "Custom"

        ''' <summary>Property set and name of each property number (the parser's ValidPropertyIDs).</summary>
        Private Shared ReadOnly PropertyByID As New Dictionary(Of Integer, String()) From {
            {0, {DocSummarySet, "Category"}}, {1, {DocSummarySet, "Manager"}}, {2, {DocSummarySet, "Company"}},
            {4, {ExtendedSet, "Status"}}, {5, {ExtendedSet, "Username"}}, {7, {ExtendedSet, "DocumentID"}},
            {8, {ExtendedSet, "Hardware"}}, {9, {"MechanicalModeling", "Material"}},
            {10, {ProjectSet, "Document Number"}}, {11, {ProjectSet, "Revision"}}, {12, {ProjectSet, "Project Name"}},
            {13, {SummarySet, "Title"}}, {14, {SummarySet, "Subject"}}, {15, {SummarySet, "Author"}},
            {16, {SummarySet, "Keywords"}}, {17, {SummarySet, "Comments"}}, {19, {SummarySet, "Last Author"}},
            {20, {SummarySet, "Creation Date"}}}

        ''' <summary>The value of property number ID, also set in Value; throws when it is missing.</summary>
        Public Shared Function GetDocPropertyByID(ByVal Doc As SolidEdgeDocument, ByVal ID As Integer, ByRef Value As String) As String
            Dim setAndName As String() = Nothing
            ' Only the numbers listed in PropertyByID are accepted; 3, 6 and 18 are absent there
            ' and so throw like any other unknown number.
            If Not PropertyByID.TryGetValue(ID, setAndName) Then Throw New ArgumentOutOfRangeException("ID", ID, "Unknown property number")
            ' Value is filled before the return, so callers may use either the ByRef argument or
            ' the result.
            Value = CStr(Doc.Properties(setAndName(0))(setAndName(1)).Value)
            Return Value
        End Function

        ''' <summary>A custom property's value, or "" when it is missing.</summary>
        Public Shared Function GetDocCustomProperty(ByVal Doc As SolidEdgeDocument, ByVal Name As String) As String
            ' Checking first turns a missing custom property into "" instead of letting the lookup
            ' fail.
            If Not TestDocCustomPropertyExists(Doc, Name) Then Return ""
            Return CStr(Doc.Properties(CustomSet)(Name).Value)
        End Function

        Public Shared Function TestDocCustomPropertyExists(ByVal Doc As SolidEdgeDocument, ByVal Name As String) As Boolean
            Try
                ' Only an ArgumentException from the lookup counts as missing; any other exception
                ' passes on to the caller.
                Return Doc.Properties(CustomSet)(Name) IsNot Nothing
            Catch ex As ArgumentException
                Return False
            End Try
        End Function
    End Class

End Namespace
