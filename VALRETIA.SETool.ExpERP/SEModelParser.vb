Imports System.Text
Imports VALRETIA.Framework.Interfaces
Imports SolidEdgeAssembly_VALRETIA
Imports log4net
Imports System.Globalization

''' <summary>
''' Reads a part or assembly into transfer elements and returns per-file field values and
''' per-assembly BOM line values; ReadInputItems must run before the two Read...ForItem methods.
''' </summary>
Public Class SEModelParser
    Implements ITransferInputParser

    Friend Shared Property Locals() As VALRETIA.Framework.Text.NLS
        Get
            Return SETransferElement.Local
        End Get
        Set(ByVal value As VALRETIA.Framework.Text.NLS)
            SETransferElement.Local = value
        End Set
    End Property

    Friend Function GetLocalString(ByVal MessageKey As String, ByVal MessageDefault As String) As Object
        Dim msgNr As Integer

        ' With a localization table set, MessageDefault is never used.
        If SETransferElement.Local IsNot Nothing Then
            Return Locals.GetNLString(MessageKey, msgNr)
        Else
            Return MessageDefault
        End If
    End Function

    Friend Function GetLocalString(ByVal MessageKey As String, ByVal MessageDefault As String, ByVal P1 As String) As Object
        Dim msgNr As Integer

        If SETransferElement.Local IsNot Nothing Then
            Return Locals.GetNLString(MessageKey, msgNr, P1)
        Else
            ' A malformed placeholder in MessageDefault makes String.Format throw; the raw
            ' text is then returned with "???" so the broken message stays visible.
            Try
                Return String.Format(MessageDefault, P1)
            Catch ex As Exception
                Return MessageDefault & "???"
            End Try
        End If
    End Function

    ' implement members and properties of the interface
    Private _TrOptions As TransferOptions = Nothing

    Private _TopElement As SETransferElement
    Private _nodeElements As Dictionary(Of String, ITransferOptions.TransferElement)
    ' access to assembly information
    Private _AsmParser As SEAsmTree

    Private _allowedProperties As String() = [Enum].GetNames(GetType(ValidPropertyIDs))

    Private _PropertyFields As List(Of ITransferOptions.TransferField)
    Private _MaterialFields As List(Of ITransferOptions.TransferField)
    Private _FileFields As List(Of ITransferOptions.TransferField)

    Private _BOMLineFields As List(Of ITransferOptions.TransferField)
    Private _BOMParentFields As List(Of ITransferOptions.TransferField)

    Private logger As ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' InitClass sorts fields by position in this array (0 FILE, 1 PROP, 2 CPROP, 3 MAT), so
    ''' reordering entries changes which list a field lands in.
    ''' </summary>
    Private _SrcNodeElements As String() = New String() {"FILE", "PROP", "CPROP", "MAT", "NODE", "CONSTANT", "CONST"}
    Private _SrcBOMElements As String() = New String() {"BL", "PARENT", "BL.FILE", "BL.PROP", "BL.CPROP", "PARENT.FILE", "PARENT.PROP", "PARENT.CPROP", "CONSTANT", "CONST"}
    Private _SrcTypes As String() = New String() {"STRING", "DOUBLE", "DATE", "UOM", "TRANSLATE"}
    ''' <summary>
    ''' Only the names reach _allowedProperties; values without an explicit number continue from
    ''' the previous one, e.g. Hardware is 8 after DocumentID = 7, and 3, 6 and 18 are unused.
    ''' </summary>
    Public Enum ValidPropertyIDs
        Category
        Manager
        Company
        UserName = 5
        DocumentID = 7
        Hardware
        Status = 4
        Material = 9
        DocumentNumber
        Revision
        ProjectName
        Title
        Subject
        Author
        Keywords
        Comments
        LastAutor = 19
        CreationDate = 20
    End Enum


#Region "ITransferInputParser interface"

    Public ReadOnly Property TConfig() As ITransferOptions Implements ITransferInputParser.TConfig
        Get
            Return _TrOptions
        End Get
    End Property

    ''' <summary>
    ''' Element, to which all other elements are connected
    ''' </summary>
    Public Property TopElement() As ITransferOptions.TransferElement Implements ITransferInputParser.TopElement
        Get
            Return _TopElement
        End Get
        Set(ByVal value As ITransferOptions.TransferElement)
            ' Any element that is not an SETransferElement throws InvalidCastException here.
            _TopElement = CType(value, SETransferElement)
        End Set
    End Property

    ''' <summary>
    ''' List of all elements we did found
    ''' </summary>
    Public Property ElementList() As List(Of ITransferOptions.TransferElement) Implements ITransferInputParser.ElementList
        Get
            ' ToList builds a new list on each call, so adding to the result does not change
            ' the parsed elements.
            Return _nodeElements.Values.ToList
        End Get
        Set(ByVal value As List(Of ITransferOptions.TransferElement))
            ' The element list is filled only by ReadInputItems.
            Throw New NotImplementedException("no write to Element list")
        End Set
    End Property

    Public Property UniqueAsmElementList() As List(Of ITransferOptions.TransferElement) Implements ITransferInputParser.UniqueAsmElementList

    ''' <summary>
    ''' Number of elements (same as items transferred)
    ''' </summary>
    ''' <remarks>
    ''' obsolete
    ''' </remarks>
    Public Property NodeCount() As Integer Implements ITransferInputParser.NodeCount
        Get
            Return _nodeElements.Count
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Property BomLevelMax() As Integer Implements ITransferInputParser.BomLevelMax

    Public Property FormatProvider() As CultureInfo Implements ITransferInputParser.FormatProvider
    Public Property ErrText As String Implements ITransferInputParser.ErrText

    Public Sub New(ByVal TOptions As ITransferOptions)
        InitClass(TOptions)
    End Sub

    Public Function ReadInputItems() As Boolean Implements ITransferInputParser.ReadInputItems
        Dim hasError As Boolean = False

        Try
            ' add the root element is given
            If _TopElement IsNot Nothing Then _nodeElements.Add(TopElement.ID, TopElement) _
            Else ErrText = CStr(GetLocalString("Parse.ParserNoTopElement", "No top occurrence found")) : hasError = True

            If _TopElement.ModelType = SETransferElement.eSEModelType.Assembly Then
                _AsmParser = New SEAsmTree
                ' GetOccDocuments is set through the type name, so the setting applies to
                ' every later traversal, not just this parser.
                OccElementInfo.GetOccDocuments = True
                _AsmParser.UniqueAssembliesTopDown = True
                _AsmParser.FollowOccurrences = True
                _AsmParser.TraverseOccurrenceTree(CType(_TopElement.SEModelDoc, AssemblyDocument))

                ' check for errors in the load process
                For Each OccInfo As OccElementInfo In _AsmParser.FileInfos.Values
                    If Not OccInfo.IsValid Then
                        hasError = True
                        ErrText = OccInfo.OccFullFileName & vbNewLine & OccInfo.OccError
                        logger.ErrorFormat("Level: {0} : {1}, Error: {2} ", OccInfo.AsmLevelFirstFound.ToString, OccInfo.OccFullFileName, OccInfo.OccError)
                    End If
                Next

                For Each AsmNode As OccInfo In _AsmParser.UniqueAsmNodes
                    For Each Child As OccInfo In AsmNode.Children.Values
                        If Child.QuantityDescription = "" Then
                        End If
                    Next
                Next

                ' create one transferElement for each file which is involved (except root, might be a doubled occ only at other level)
                For Each OccInfo As OccElementInfo In _AsmParser.FileInfos.Values
                    ' One element per file; the first instance stored under an ID wins.
                    Dim ne As New SETransferElement(OccInfo.NodeDocument, TConfig, FormatProvider)
                    If Not _nodeElements.ContainsKey(ne.ID) Then _
                    _nodeElements.Add(ne.ID, ne)
                    ' remember the element on all OccElementInfos
                    OccInfo.TransferElement = CType(_nodeElements.Item(ne.ID), SETransferElement)
                Next
                ' connect the transfer elements to the unique list and therefore to a model, to get the active model and edit instances
                For Each OccInfo As OccInfo In _AsmParser.UniqueAsmNodes
                    For Each TransferElement As ITransferOptions.TransferElement In _nodeElements.Values
                        If OccInfo.OccElement.OccFullFileName = CType(TransferElement, SETransferElement).Fullname Then
                            UniqueAsmElementList.Add(TransferElement)
                            Exit For
                        End If
                    Next
                Next
            End If

        Catch ex As Exception
            ' An exception leaves the lists incomplete, so it fails the read; an error recorded
            ' before it keeps its text.
            hasError = True
            If ErrText = "" Then ErrText = ex.Message
        End Try

        Return Not hasError
    End Function

    ''' <summary>
    ''' after input elements are transferred into the nodes to read data from them
    ''' </summary>
    ''' <param name="Item">
    ''' Name of the element from which we transfer the value
    ''' </param>
    ''' <remarks>
    ''' can be property name, feature name ...
    ''' </remarks>
    Public Function ReadInputNodeValuesForItem(ByVal Item As ITransferOptions.TransferElement) As List(Of ITransferOptions.TransferFieldData) Implements ITransferInputParser.ReadInputNodeValuesForItem
        Dim _Values As New List(Of ITransferOptions.TransferFieldData)
        Dim sb As StringBuilder
        Dim fld As ITransferOptions.TransferField
        Dim fldDat As ITransferOptions.TransferFieldData


        ' All element fields are read here, not only the file, property and material lists
        ' built in InitClass.
        logger.Debug(String.Format("Read data from {0}, {1} fields", Item.ID, _TrOptions.ElementFields.Count))
        For Each fld In _TrOptions.ElementFields
            fldDat = New ITransferOptions.TransferFieldData With {.FieldID = fld.FieldID}
            CType(Item, SETransferElement).GetElementValue(fld, _FormatProvider, fldDat)
            ' ErrText keeps the first error seen; later errors are not copied over it.
            If ErrText = "" Then ErrText = CType(Item, SETransferElement).ErrorText
            _Values.Add(fldDat)
        Next

        ' log the collected values
        sb = New StringBuilder
        ' _Values(i) pairs with ElementFields(i) because the loop above adds exactly one entry
        ' per field in the same order.
        For i As Integer = 0 To _TrOptions.ElementFields.Count - 1
            sb.AppendFormat("{0}=""{1}""-->""{2}"",", _TrOptions.ElementFields(i).Name, _Values(i).InValue, _Values(i).OutValue)
        Next
        ' output in log4net
        logger.Debug(sb.ToString)

        Return _Values
    End Function

    ''' <summary>
    ''' after input elements are transferred into the nodes to read data from them
    ''' </summary>
    ''' <param name="Item">
    ''' Name of the element from which we transfer the assembly structure
    ''' </param>
    ''' <remarks>
    ''' here we do the specialitys, to add linevalues and so on
    ''' </remarks>
    Public Function ReadInputBomValuesForItem(ByVal Item As ITransferOptions.TransferElement) As List(Of List(Of ITransferOptions.TransferFieldData)) Implements ITransferInputParser.ReadInputBomValuesForItem
        Dim _Values As New List(Of List(Of ITransferOptions.TransferFieldData))
        Dim LineValues As List(Of ITransferOptions.TransferFieldData)
        Dim setItem As SETransferElement = CType(Item, SETransferElement)
        Dim sb As StringBuilder
        Dim OccInfo As OccInfo = Nothing

        ' _AsmParser exists only after ReadInputItems ran on an assembly top element.
        For Each AsmNode As OccInfo In _AsmParser.UniqueAsmNodes
            If AsmNode.OccElement.OccFullFileName = setItem.Fullname Then
                OccInfo = AsmNode
                Exit For
            End If
        Next

        ' An item that is not a unique assembly gives an empty list, and only a blank line is
        ' logged.
        If OccInfo IsNot Nothing Then
            logger.Debug(String.Format("Read data from {0}, {1} fields", Item.ID, _TrOptions.StructureFields.Count))
            LineValues = Nothing

            ' loop over the only the children
            For i As Integer = 0 To OccInfo.Children.Count - 1
                ' GetStructureValues assigns a new list through ByRef, so each BOM line gets
                ' its own list.
                LineValues = Nothing
                GetStructureValues(OccInfo.Children.Values(i), _FormatProvider, LineValues)
                _Values.Add(LineValues)
            Next
        End If

        ' log the collected values
        sb = New StringBuilder
        sb.AppendLine()
        For Occurrence As Integer = 0 To _Values.Count - 1
            For FieldIndex As Integer = 0 To _TrOptions.StructureFields.Count - 1
                sb.AppendFormat("{0}=""{1}""-->""{2}"",", _TrOptions.StructureFields(FieldIndex).Name, _Values(Occurrence)(FieldIndex).InValue, _Values(Occurrence)(FieldIndex).OutValue)
            Next
            sb.AppendLine()
        Next
        ' output in log4net
        logger.Debug(sb.ToString)

        Return _Values
    End Function


#End Region

    Private Sub InitClass(ByVal TOptions As ITransferOptions)
        _TrOptions = CType(TOptions, TransferOptions)
        _TopElement = Nothing
        _BomLevelMax = -1
        _ErrText = ""
        ' Invariant culture keeps number and date conversion independent of the machine locale
        ' until FormatProvider is set.
        _FormatProvider = CultureInfo.InvariantCulture
        _nodeElements = New Dictionary(Of String, ITransferOptions.TransferElement)
        UniqueAsmElementList = New List(Of ITransferOptions.TransferElement)
        _FileFields = New List(Of ITransferOptions.TransferField)
        _PropertyFields = New List(Of ITransferOptions.TransferField)
        _MaterialFields = New List(Of ITransferOptions.TransferField)
        _BOMLineFields = New List(Of ITransferOptions.TransferField)
        _BOMParentFields = New List(Of ITransferOptions.TransferField)

        ' define the elements and target property of these elements from which we get values
        With _TrOptions
            ' ErrText becomes whatever InitLists returns, replacing the empty value set above.
            _ErrText = .InitLists(_SrcNodeElements.ToList,
                                  _SrcBOMElements.ToList,
                                  _SrcTypes.ToList)
        End With

        ' separate the lists into parts for the different targets
        Dim sb As New StringBuilder
        Dim sourceElement As String
        For Each fld As ITransferOptions.TransferField In _TrOptions.ElementFields
            ' ToUpper makes the configured source name match the upper-case tables regardless
            ' of case.
            sourceElement = fld.SourceElement.ToUpper
            If sourceElement = _SrcNodeElements(0) Then
                _FileFields.Add(fld)
            ElseIf sourceElement = _SrcNodeElements(1) OrElse sourceElement = _SrcNodeElements(2) Then
                _PropertyFields.Add(fld)
            ElseIf sourceElement = _SrcNodeElements(3) Then
                _MaterialFields.Add(fld)
            End If
            sb.Append(fld.ToString)
        Next
        logger.InfoFormat("Element fields: {0}", sb.ToString)

        sb = New StringBuilder
        For Each fld As ITransferOptions.TransferField In _TrOptions.StructureFields
            ' Structure fields with source FILE become line fields and PROP become parent
            ' fields; any other source, including the BL and PARENT names, lands in neither
            ' list.
            sourceElement = fld.SourceElement.ToUpper
            If sourceElement = _SrcNodeElements(0) Then
                _BOMLineFields.Add(fld)
            ElseIf sourceElement = _SrcNodeElements(1) Then
                _BOMParentFields.Add(fld)
            End If
            sb.Append(fld.ToString)
        Next
        logger.InfoFormat("BOM fields: {0}", sb.ToString)

    End Sub

    Private Sub GetStructureValues(ByVal LineOccInfo As OccInfo, ByVal FormatProvider As System.Globalization.CultureInfo,
                                   ByRef FieldValues As List(Of ITransferOptions.TransferFieldData))
        ' the DataField information are expected to be filled, we just walk now along and collect inforamtions

        FieldValues = New List(Of ITransferOptions.TransferFieldData)
        ' TransferElement is set in ReadInputItems, so this needs that pass to have run.
        logger.Debug(String.Format("Read data from {0}, {1} fields", LineOccInfo.OccElement.TransferElement.ID, _TrOptions.StructureFields.Count))
        ' An exception in one field keeps that field's entry and its text, so the line keeps one
        ' entry per structure field.
        For Each fld As ITransferOptions.TransferField In _TrOptions.StructureFields
            Dim fldDat As New ITransferOptions.TransferFieldData With {.FieldID = fld.FieldID}
            Try
                LineOccInfo.OccElement.TransferElement.GetStructureValue(LineOccInfo, fld, FormatProvider, fldDat)
                ' move error text 
                If ErrText = "" Then ErrText = LineOccInfo.OccElement.TransferElement.ErrorText
            Catch ex As Exception
                If ErrText = "" Then ErrText = ex.Message
            End Try
            FieldValues.Add(fldDat)
        Next
    End Sub
End Class
