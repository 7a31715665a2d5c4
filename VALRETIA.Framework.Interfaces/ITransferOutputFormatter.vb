''' <summary>
''' Interface for output formatters (there maybe different formatters for different output formats)
''' </summary>
''' <remarks></remarks>
Public Interface ITransferOutputFormatter

    Property ErrText As String

    ''' <summary>
    ''' Here TOptions is the input parser, while in WriteNodes and WriteBom TOptions is the
    ''' ITransferOptions.
    ''' </summary>
    Function InitOutput(ByVal OOptions As ITransferOutputOptions, ByVal TOptions As ITransferInputParser) As Boolean

    Function WriteNodes(ByVal TOptions As ITransferOptions, ByVal InParser As ITransferInputParser) As Boolean
    Function WriteBom(ByVal TOptions As ITransferOptions, ByVal InParser As ITransferInputParser) As Boolean

    Function FinalizeOuput() As Boolean

End Interface
