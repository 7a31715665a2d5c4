''' <summary>
''' Interface for reading input - Interfaces/Classes are defined in the specific TransferConfig that is used
''' </summary>
''' <remarks></remarks>
Public Interface ITransferInputParser

    ''' <summary>
    ''' Reference to config for output - used to create the transfer elements/fields.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property TConfig As ITransferOptions

    ''' <summary>
    ''' Base or top level element (for pure BOM list, this is only a reference element)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property TopElement As ITransferOptions.TransferElement
    ''' <summary>
    ''' All unique node elements
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ElementList As List(Of ITransferOptions.TransferElement)
    ''' <summary>
    ''' Unique assemblies (all BOM elements with a bom list in itself, this is the list for BOM enumaration)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property UniqueAsmElementList As List(Of ITransferOptions.TransferElement)

    ''' <summary>
    ''' Count of all elements incl. top and bottom child node 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property NodeCount As Integer

    ''' <summary>
    ''' Max. level (bottom level =1)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property BomLevelMax As Integer

    ''' <summary>
    ''' Format provider,e.g. D/M/H/M/S - why are those not just setings?????
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property FormatProvider As System.Globalization.CultureInfo

    ''' <summary>
    ''' ErrText is the only text member of this interface. ReadInputItems returns just a
    ''' Boolean, so nothing else here can carry detail about its result.
    ''' </summary>
    Property ErrText As String

    ''' <summary>
    ''' Method for start of reading all items readInputItems, used for protocol
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ReadInputItems() As Boolean
    ''' <summary>
    ''' This method is called to read all node values for an item (src specific fields)
    ''' Returns the values for that field with field IDs assigned from the config
    ''' </summary>
    ''' <param name="Item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ReadInputNodeValuesForItem(ByVal Item As ITransferOptions.TransferElement) As List(Of ITransferOptions.TransferFieldData)
    ''' <summary>
    ''' This method is called first to read input Bom values for ONE item
    ''' This item is used later to iterate through all BOM items according to the Number of Lists
    ''' Same FieldData format as for nodes is used for fields. 
    ''' For easier parent/child access Bom is returned as List of Lists where each List of fields represents one line item in bom (one child) 
    ''' </summary>
    ''' <param name="Item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ReadInputBomValuesForItem(ByVal Item As ITransferOptions.TransferElement) As List(Of List(Of ITransferOptions.TransferFieldData))

End Interface
