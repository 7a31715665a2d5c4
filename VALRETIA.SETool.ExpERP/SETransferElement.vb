' Wraps one Solid Edge part, sheet-metal or assembly document as a transfer element and turns
' configured transfer fields into formatted output strings. The constructor classifies the
' document, then at once reads the ID and revision through the same field-reading path that
' callers use later. GetElementValue reads values from the element itself, while GetStructureValue
' reads values tied to a bill-of-materials line and its parent, borrowing those elements' readers
' for dotted sources. Each reader fills FieldData.InValue and passes it to FormatValue, which
' builds OutValue from the field's source type and target format. Unknown names raise exceptions
' that both entry points catch, log and store in ErrorText instead of rethrowing.
Imports interop = SolidEdgeFramework_VALRETIA
Imports System.Globalization
Imports System.Reflection
Imports log4net

Public Class SETransferElement
    Inherits VALRETIA.Framework.Interfaces.ITransferOptions.TransferElement
    ''' <summary>
    ''' Undefined is the first member, so an instance whose constructor returned early, or whose
    ''' document type is not handled, reports Undefined.
    ''' </summary>
    Public Enum eSEModelType
        Undefined
        Part
        Sheet
        Assembly
    End Enum
#Region "Fields"
    Private _ModelType As eSEModelType
    Private _ModelDoc As interop.SolidEdgeDocument = Nothing
    Private _Fullname As String
    ''' <summary>
    ''' One logger per instance, named after the declaring type, so every instance writes to the
    ''' same log category.
    ''' </summary>
    Private logger As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)
#End Region

#Region " NLS "
    ''' <summary>
    ''' Shared by all instances; while it is unset, GetLocalString falls back to the default message
    ''' text.
    ''' </summary>
    Friend Shared Property Local() As VALRETIA.Framework.Text.NLS
    ''' <summary>
    ''' With no NLS object the default text is filled with P1 and p2, e.g. "Error reading {0}: {1}"
    ''' becomes "Error reading Field: message"; if the default has a bad placeholder, String.Format
    ''' throws and the raw default is returned with "???" appended.
    ''' </summary>
    Friend Function GetLocalString(ByVal MessageKey As String, ByVal MessageDefault As String, ByVal P1 As String, ByVal p2 As String) As Object
        If Local IsNot Nothing Then
            Return Local.GetNLString(MessageKey, 0, P1, p2)
        Else
            Try
                Return String.Format(MessageDefault, P1, p2)
            Catch ex As Exception
                Return MessageDefault & "???"
            End Try
        End If
    End Function

#End Region
    ''' <summary>
    ''' Only the three handled document types keep a reference to SEDoc; any other type leaves the
    ''' model document Nothing and the full name empty.
    ''' </summary>
    Public Sub New(ByVal SEDoc As interop.SolidEdgeDocument, ByVal TOptions As VALRETIA.Framework.Interfaces.ITransferOptions, ByVal FormatProvider As CultureInfo)

        ' A Nothing document leaves every field at its default, so ModelType stays Undefined and
        ' no ID or revision is read.
        If SEDoc Is Nothing Then Return
        Select Case SEDoc.Type
            Case interop.DocumentTypeConstants.igPartDocument
                _ModelType = eSEModelType.Part
                _ModelDoc = SEDoc
                _Fullname = _ModelDoc.FullName
            Case interop.DocumentTypeConstants.igSheetMetalDocument
                _ModelType = eSEModelType.Sheet
                _ModelDoc = SEDoc
                _Fullname = _ModelDoc.FullName
            Case interop.DocumentTypeConstants.igAssemblyDocument
                _ModelType = eSEModelType.Assembly
                _ModelDoc = SEDoc
                _Fullname = _ModelDoc.FullName
                ' Only assemblies are marked as having a bill of materials.
                HasBom = True

            Case Else
                _ModelType = eSEModelType.Undefined
                _Fullname = ""
        End Select
        ' The ID read needs _ModelDoc and _Fullname already set, because the ID fields are
        ' resolved through this element's own readers.
        If _ModelType <> eSEModelType.Undefined Then
            GetElementID(TOptions, FormatProvider) 'ID & REV
        End If

    End Sub

    Public ReadOnly Property ModelType() As eSEModelType
        Get
            Return _ModelType
        End Get
    End Property

    Public ReadOnly Property SEModelDoc() As interop.SolidEdgeDocument
        Get
            Return _ModelDoc
        End Get
    End Property

    Public ReadOnly Property Fullname() As String
        Get
            Return _Fullname
        End Get
    End Property
    Public ReadOnly Property Filename() As String
        Get
            ' Derived from the stored full name on each call, e.g. "C:\Parts\Bracket.par" gives
            ' "Bracket.par"; FileNameOnly gives "Bracket".
            Return IO.Path.GetFileName(_Fullname)
        End Get
    End Property
    Public ReadOnly Property FileNameOnly() As String
        Get
            Return IO.Path.GetFileNameWithoutExtension(_Fullname)
        End Get
    End Property

    ''' <summary>
    ''' Holds the message of the most recent failed read; a later successful read does not clear it.
    ''' </summary>
    Public Property ErrorText() As String
#Region "GetElementValues"

    ''' <summary>
    ''' Dispatches on the source element, case-insensitively, to the reader for this element; any
    ''' exception from a reader is caught here, so callers learn of failures only through ErrorText
    ''' and the log.
    ''' </summary>
    Public Overloads Sub GetElementValue(ByVal Field As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField, ByVal FormatProvider As CultureInfo, ByVal FieldData As VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData)
        Try
            Select Case Field.SourceElement.ToUpper
                Case "NODE"
                    GetElementNodeValue(Field, FormatProvider, FieldData)
                Case "FILE"
                    GetElementFileValue(Field, FormatProvider, FieldData)
                Case "PROP"
                    GetElementPropValue(Field, FormatProvider, FieldData)
                Case "CPROP"
                    GetElementCustomPropValue(Field, FormatProvider, FieldData)
                Case "MAT"
                    ' Material data is read only for part and sheet-metal documents; an assembly
                    ' gets an empty output.
                    If ModelType = eSEModelType.Part Or ModelType = eSEModelType.Sheet Then
                        GetElementMaterialValue(Field, FormatProvider, FieldData)
                    Else
                        FieldData.OutValue = ""
                    End If
                Case "CONSTANT", "CONST"
                    ' A constant field carries its literal output in TargetFormat, with no
                    ' formatting applied.
                    FieldData.OutValue = Field.TargetFormat
                Case Else
                    ' An unknown source element is only logged, so FieldData keeps whatever values
                    ' it already had.
                    logger.Warn("Unknown source element: " & Field.SourceElement)
            End Select
        Catch ex As Exception
            ErrorText = GetLocalString("Parse.ReadingError", "Error reading {0}: {1}", Field.ToString, ex.Message)
            logger.Error(ErrorText)
        End Try
    End Sub
    ''' <summary>
    ''' Reads values for one bill-of-materials line: "BL" and "PARENT" give line and parent data,
    ''' and dotted forms such as "BL.PROP" or "PARENT.CPROP" run the named reader on the line's or
    ''' the parent's own transfer element.
    ''' </summary>
    Public Sub GetStructureValue(ByVal BLOccInfo As OccInfo, ByVal Field As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField, ByVal FormatProvider As CultureInfo, ByVal FieldData As VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData)
        Try
            Select Case Field.SourceElement.ToUpper()
                Case "BL"
                    GetBomLineValue(BLOccInfo, Field, FormatProvider, FieldData)
                Case "PARENT"
                    GetParentNodeValue(BLOccInfo, Field, FormatProvider, FieldData)
                Case "CONSTANT", "CONST"
                    FieldData.OutValue = Field.TargetFormat
                Case Else
                    If Field.SourceElement.ToUpper().StartsWith("BL.") Or Field.SourceElement.ToUpper().StartsWith("PARENT.") Then
                        Dim ElObj As SETransferElement = Nothing
                        If Field.SourceElement.ToUpper().StartsWith("BL") Then
                            ' A source such as "BL.CPROP" takes this branch and reads from the
                            ' element the line refers to, not from this element.
                            ElObj = BLOccInfo.OccElement.TransferElement
                        ElseIf Field.SourceElement.ToUpper().StartsWith("PARENT") Then
                            ElObj = BLOccInfo.Parent.OccElement.TransferElement
                        End If
                        If ElObj IsNot Nothing Then
                            ' Everything after the first dot becomes the sub-element, e.g.
                            ' "Parent.CProp" gives "CPROP".
                            Dim subEle As String = Field.SourceElement.Substring(Field.SourceElement.IndexOf("."c) + 1).ToUpper
                            ' The field is copied so that rewriting SourceElement does not change
                            ' the caller's field definition.
                            Dim FieldEl As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField = New VALRETIA.Framework.Interfaces.ITransferOptions.TransferField(Field)
                            FieldEl.SourceElement = subEle
                            Select Case subEle
                                Case "PROP"
                                    ElObj.GetElementPropValue(FieldEl, FormatProvider, FieldData)
                                Case "CPROP"
                                    ElObj.GetElementCustomPropValue(FieldEl, FormatProvider, FieldData)
                                Case "FILE"
                                    ElObj.GetElementFileValue(FieldEl, FormatProvider, FieldData)
                                Case Else
                                    ' Only PROP, CPROP and FILE are accepted after the dot; forms
                                    ' such as "BL.MAT" are logged and skipped.
                                    logger.Warn("Unknown source element: " & Field.SourceElement)
                            End Select
                        End If
                    Else
                        logger.Warn("Unknown source element: " & Field.SourceElement)
                    End If
            End Select
        Catch ex As Exception
            ' Failures in another element's reader land here, so they are recorded in this
            ' element's ErrorText.
            ErrorText = GetLocalString("Parse.ReadingError", "Error reading {0}: {1}", Field.ToString, ex.Message)
            logger.Error(ErrorText)
        End Try
    End Sub
    Friend Sub GetElementNodeValue(ByVal Field As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField, ByVal FormatProvider As CultureInfo, ByRef FieldData As VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData)
        ' Field names are matched in lower case, so "ID", "Id" and "ElementID" all give the
        ' identifier.
        Select Case Field.SourceName.ToLower
            Case "id", "elementid"
                FieldData.InValue = ID
                FormatValue(FieldData, Field, FormatProvider)
            Case "revid", "rev"
                FieldData.InValue = Rev
                FormatValue(FieldData, Field, FormatProvider)
            Case Else
                logger.Warn("Unknown field in Element: " & Field.SourceName)
                FieldData.InValue = ""
                FieldData.OutValue = ""
                ' Both outputs are blanked before throwing, so a caught failure leaves empty
                ' values rather than stale ones.
                Throw New NotImplementedException(GetLocalString("Parse.UnkownElementField", "Unknown field in {0}: {1}", "Element", Field.SourceName))
        End Select
    End Sub
    Friend Sub GetElementFileValue(ByVal Field As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField, ByVal FormatProvider As CultureInfo, ByRef FieldData As VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData)
        Select Case Field.SourceName.ToLower
            Case "name"
                FieldData.InValue = Filename
                FormatValue(FieldData, Field, FormatProvider)
            Case "fullname"
                FieldData.InValue = Fullname
                FormatValue(FieldData, Field, FormatProvider)
            Case "namewithoutextension"
                FieldData.InValue = FileNameOnly
                FormatValue(FieldData, Field, FormatProvider)
            Case Else
                logger.Warn("Unknown field in FILE: " & Field.SourceName)
                FieldData.InValue = ""
                FieldData.OutValue = ""
                Throw New NotImplementedException(GetLocalString("Parse.UnkownElementField", "Unknown field in {0}: {1}", "FILE", Field.SourceName))
        End Select
    End Sub
    Friend Sub GetElementPropValue(ByVal Field As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField, ByVal FormatProvider As CultureInfo, ByRef FieldData As VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData)
        Dim PropID As SEModelParser.ValidPropertyIDs
        Dim Value As String = ""
        Try
            ' Enum.Parse is case-sensitive here, so SourceName must match a property ID name
            ' exactly; a non-matching name and a failing property read both end up reported as an
            ' unknown field.
            PropID = [Enum].Parse(GetType(SEModelParser.ValidPropertyIDs), Field.SourceName)
            FieldData.InValue = VALRETIA.SolidEdge.Basic.SEProperties.GetDocPropertyByID(SEModelDoc, PropID, Value)
        Catch ex As Exception
            logger.Warn("Unknown field in PROP: " & Field.SourceName)
            FieldData.InValue = ""
            Throw New NotImplementedException(GetLocalString("Parse.UnkownElementField", "Unknown field in {0}: {1}", "PROP", Field.SourceName))
        End Try
        ' Formatting runs outside the Try, so a format error is not reported as an unknown
        ' property.
        FormatValue(FieldData, Field, FormatProvider)
    End Sub
    Private Sub GetElementID(ByVal TrOptions As TransferOptions, ByVal FormatProvider As CultureInfo)
        Dim FieldData As New VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData
        ' IDFields(0) fills ID and IDFields(1) fills Rev, so the options must hold at least two ID
        ' fields. Each read gets its own FieldData, so a failed Rev read leaves Rev empty.
        GetElementValue(TrOptions.IDFields(0), FormatProvider, FieldData)
        ID = FieldData.OutValue
        FieldData = New VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData
        GetElementValue(TrOptions.IDFields(1), FormatProvider, FieldData)
        Rev = FieldData.OutValue
    End Sub
    ''' <summary>
    ''' Custom properties are looked up by the raw SourceName; an empty value is accepted whether
    ''' the property is missing or just blank, and the existence check only decides whether a debug
    ''' message is logged.
    ''' </summary>
    Private Sub GetElementCustomPropValue(ByVal Field As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField, ByVal FormatProvider As CultureInfo, ByRef FieldData As VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData)
        Try
            FieldData.InValue = VALRETIA.SolidEdge.Basic.SEProperties.GetDocCustomProperty(SEModelDoc, Field.SourceName)
            If FieldData.InValue = "" Then
                If VALRETIA.SolidEdge.Basic.SEProperties.TestDocCustomPropertyExists(SEModelDoc, Field.SourceName) = False Then
                    logger.DebugFormat("Property {0} in Custom properties not defined", Field.SourceName)
                End If
            End If
        Catch ex As Exception
            logger.Warn("Unknown field in CPROP: " & Field.SourceName)
            FieldData.InValue = ""
            Throw New NotImplementedException(GetLocalString("Parse.UnkownElementField", "Unknown field in {0}: {1}", "CPROP", Field.SourceName))
        End Try
        FormatValue(FieldData, Field, FormatProvider)
    End Sub
    Private Sub GetElementMaterialValue(ByVal Field As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField, ByVal FormatProvider As CultureInfo, ByRef FieldData As VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData)
        Dim MSTemplate As String
        Dim matTable As interop.MatTable = Nothing
        MSTemplate = ""
        ' Outputs are reset first, so each path that writes nothing, such as "smplate" on a part,
        ' ends with empty strings.
        FieldData.InValue = ""
        FieldData.OutValue = ""
        Select Case Field.SourceName.ToLower
            Case "name"
                Dim Value As Object = Nothing
                ' Late binding through CObj lets the same call serve part and sheet-metal
                ' documents.
                CObj(_ModelDoc).GetGlobalParameter(SolidEdgePart_VALRETIA.PartGlobalConstants.MaterialName, Value)
                FieldData.InValue = Value.ToString
                FormatValue(FieldData, Field, FormatProvider)
            Case "smplate"
                If _ModelType = eSEModelType.Sheet Then
                    ' Any failure while reading the gage name is ignored, leaving InValue empty,
                    ' which is then formatted as usual.
                    Try
                        matTable = _ModelDoc.Parent.GetMaterialTable()
                        matTable.GetCurrentGageName(_ModelDoc, MSTemplate)
                        FieldData.InValue = MSTemplate
                    Catch ex As Exception
                    Finally
                        ' Runs whether or not the read succeeded, so the material table COM object
                        ' is released on every path.
                        ToolBase.ReleaseCOM(matTable)
                    End Try
                End If
                FormatValue(FieldData, Field, FormatProvider)
            Case "thickness"
                If _ModelType = eSEModelType.Sheet Then
                    Dim thickness As Object = Nothing
                    CObj(_ModelDoc).GetGlobalParameter(SolidEdgePart_VALRETIA.SheetMetalGlobalConstants.SheetThickness, thickness)
                    ' Only a Double result is written; anything else leaves both outputs empty.
                    If TypeOf thickness Is Double Then
                        ' The thickness is multiplied by 1000 before formatting, e.g. 0.0025
                        ' becomes 2.5 and with the default "#.#" format gives "2.5"; a thickness
                        ' of 0 formats to an empty string under "#.#".
                        FormatValue(thickness * 1000.0, FieldData, Field, FormatProvider)
                    End If
                End If
            Case Else
                logger.Warn("Unknown field in MAT: " & Field.SourceName)
                FieldData.InValue = ""
                FieldData.OutValue = ""
                Throw New NotImplementedException(GetLocalString("Parse.UnkownElementField", "Unknown field in {0}: {1}", "MAT", Field.SourceName))
        End Select
    End Sub
#End Region

#Region "GetStructureValue"

    Private Sub GetBomLineValue(ByVal BLOccInfo As OccInfo, ByVal Field As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField, ByVal FormatProvider As CultureInfo, ByRef FieldData As VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData)
        Select Case Field.SourceName.ToLower
            Case "quantity"
                ' The quantity goes to the Double overload, so SourceType is ignored and only
                ' TargetFormat applies.
                FormatValue(BLOccInfo.QuantityValue, FieldData, Field, FormatProvider)
            Case "unitofmeasure", "unit", "uom"
                ' Trimmed so that padded unit descriptions compare and print cleanly.
                FieldData.InValue = BLOccInfo.QuantityDescription.Trim
                FormatValue(FieldData, Field, FormatProvider)
            Case "id", "elementid"
                ' The ID comes from the transfer element of the line's occurrence, i.e. the child,
                ' not from this element.
                Dim ElObj As SETransferElement = BLOccInfo.OccElement.TransferElement
                FieldData.InValue = ElObj.ID
                FormatValue(FieldData, Field, FormatProvider)
            Case "revid", "rev"
                Dim ElObj As SETransferElement = BLOccInfo.OccElement.TransferElement
                FieldData.InValue = ElObj.Rev
                FormatValue(FieldData, Field, FormatProvider)
            Case Else
                logger.Warn("Unknown field in BL: " & Field.SourceName)
                FieldData.InValue = ""
                FieldData.OutValue = ""
                Throw New NotImplementedException(GetLocalString("Parse.UnkownElementField", "Unknown field in {0}: {1}", "BL", Field.SourceName))

        End Select
    End Sub
    Private Sub GetParentNodeValue(ByVal BLOccInfo As OccInfo, ByVal Field As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField, ByVal FormatProvider As CultureInfo, ByRef FieldData As VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData)
        ' The parent element is looked up before the field name is checked, so even an unknown
        ' field name needs a parent on the line.
        Dim ElObj As SETransferElement = BLOccInfo.Parent.OccElement.TransferElement
        Select Case Field.SourceName.ToLower
            Case "id", "elementid"
                FieldData.InValue = ElObj.ID
                FormatValue(FieldData, Field, FormatProvider)
            Case "revid", "rev"
                FieldData.InValue = ElObj.Rev
                FormatValue(FieldData, Field, FormatProvider)
            Case Else
                logger.Warn("Unknown field in Element: " & Field.SourceName)
                FieldData.InValue = ""
                FieldData.OutValue = ""
                Throw New NotImplementedException(GetLocalString("Parse.UnkownElementField", "Unknown field in {0}: {1}", "Element", Field.SourceName))
        End Select
    End Sub
#End Region

#Region "assignValue"

    ''' <summary>
    ''' Turns InValue into OutValue according to SourceType; a Nothing input is treated as an empty
    ''' string first.
    ''' </summary>
    Private Overloads Sub FormatValue(ByVal FieldData As VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData, ByVal Field As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField, ByVal FormatProvider As CultureInfo)
        With FieldData
            If .InValue Is Nothing Then .InValue = ""
            Select Case Field.SourceType.ToLower
                Case "", "string" ' Pas de format
                    If Field.TargetFormat = "" Then
                        .OutValue = .InValue
                    Else
                        ' TargetFormat acts as a composite format, e.g. "PN-{0}" with "123" gives
                        ' "PN-123".
                        .OutValue = String.Format(Field.TargetFormat, .InValue)
                    End If
                Case "double"
                    Dim val As Double
                    Try
                        ' Parsing uses the given culture, e.g. "12,5" under a comma-decimal
                        ' culture gives 12.5, which the default "#.#" prints as "12,5"; an
                        ' unparsable input gives an empty output.
                        val = Double.Parse(.InValue, FormatProvider)
                        If Field.TargetFormat = "" Then
                            .OutValue = val.ToString("#.#", FormatProvider)
                        Else
                            .OutValue = val.ToString(Field.TargetFormat, FormatProvider)
                        End If
                    Catch ex As Exception
                        .OutValue = ""
                    End Try
                Case "date"
                    Dim sdate As Date
                    Try
                        ' The date is parsed with the current culture, while the output uses
                        ' FormatProvider; the default output is "yyyyMMdd", e.g. 2021-03-07 gives
                        ' "20210307".
                        sdate = Date.Parse(.InValue)
                        If Field.TargetFormat = "" Then
                            .OutValue = sdate.ToString("yyyyMMdd", FormatProvider)
                        Else
                            .OutValue = sdate.ToString(Field.TargetFormat, FormatProvider)
                        End If
                    Catch ex As Exception
                        .OutValue = ""
                    End Try
                Case "uom"
                    ' For units, TargetFormat serves as the fallback value when no unit was read.
                    If FieldData.InValue = "" Then
                        .OutValue = Field.TargetFormat
                    Else
                        .OutValue = .InValue
                    End If
                Case "translate"

                    ' With no translator table, OutValue is left as it was; a value missing from
                    ' the table passes through unchanged.
                    If Not (Field.Translator Is Nothing) Then
                        If Field.Translator.ContainsKey(.InValue) Then
                            .OutValue = Field.Translator(.InValue)
                        Else
                            .OutValue = .InValue
                        End If
                    End If
                Case Else
                    logger.Warn("Unknown value type: " & Field.SourceType)

                    ' An unknown source type is raised to the calling entry point, which records
                    ' it in ErrorText.
                    Throw New NotImplementedException(GetLocalString("Parse.UnkownFormat", "Unknown Format in {0}: {1}", Field.Name, Field.SourceType))
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Formats a number directly, bypassing SourceType and leaving InValue untouched; an empty
    ''' TargetFormat uses "#.#", so 3 prints "3", 2.37 prints "2.4" and 0 prints an empty string.
    ''' </summary>
    Private Overloads Sub FormatValue(ByVal Value As Double, ByVal FieldData As VALRETIA.Framework.Interfaces.ITransferOptions.TransferFieldData, ByVal Field As VALRETIA.Framework.Interfaces.ITransferOptions.TransferField, ByVal FormatProvider As CultureInfo)
        With FieldData
            If Field.TargetFormat = "" Then
                .OutValue = Value.ToString("#.#", FormatProvider)
            Else
                .OutValue = Value.ToString(Field.TargetFormat, FormatProvider)
            End If
        End With
    End Sub

#End Region


End Class
