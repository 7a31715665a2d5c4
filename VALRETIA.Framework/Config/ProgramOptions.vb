Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Config

    ''' <summary>
    ''' Keeps a program's option objects and reads them from XML: the root element is named after
    ''' the program, each option object is an element named after its class, and each browsable
    ''' property a child element (a list property holds one element per item, named after the item
    ''' class). Properties that a file lacks keep their defaults. Global options come from a shared
    ''' file; private (per-user) options from the user's file, which SaveUserChanges writes.
    ''' </summary>
    Public Class ProgramOptions

        Public Enum OptTypeGlobal
            optTypeXmlFile
        End Enum

        Public Enum OptTypePrivate
            optTypeUserXmlFile
        End Enum

        ''' <summary>
        ''' Names both the root element that Load requires and the private file; with ProgramName
        ''' "Tool" and PrivatePath "C:\Opt", PrivateFileName is "C:\Opt\Tool.xml".
        ''' </summary>
        Private ReadOnly _ProgramName As String
        ''' <summary>
        ''' Load walks these lists in the order the objects were added and stops at the first
        ''' section that fails, so objects added earlier may already hold values from the file.
        ''' </summary>
        Private ReadOnly _GlobalOptions As New List(Of Object)
        Private ReadOnly _PrivateOptions As New List(Of Object)
        ''' <summary>
        ''' An empty string means the last InitializeGlobal loaded every section.
        ''' </summary>
        Private _GlobalError As String = ""
        Private _GlobalInitialized As Boolean = False

        Public Property GlobalOptType As OptTypeGlobal
        Public Property PrivateOptType As OptTypePrivate
        Public Property GlobalFileName As String = ""
        Public Property PrivatePath As String = ""

        Public Sub New(ByVal ProgramName As String)
            _ProgramName = ProgramName
        End Sub

        Public ReadOnly Property PrivateFileName As String
            Get
                Return PrivatePath & "\" & _ProgramName & ".xml"
            End Get
        End Property

        ''' <summary>"" or why the global file could not be loaded.</summary>
        Public ReadOnly Property GlobalError As String
            Get
                Return _GlobalError
            End Get
        End Property

        Public ReadOnly Property GlobalInitialized As Boolean
            Get
                Return _GlobalInitialized
            End Get
        End Property

        Public Sub AddGlobalOption(ByVal OptionObject As Object)
            _GlobalOptions.Add(OptionObject)
        End Sub

        Public Sub AddPrivateOption(ByVal OptionObject As Object)
            _PrivateOptions.Add(OptionObject)
        End Sub

        ''' <summary>Reads the global file; with ShowError a load error is also shown in a message box.</summary>
        Public Sub InitializeGlobal(ByVal ShowError As Boolean)
            _GlobalError = Load(GlobalFileName, _GlobalOptions)
            ' Calling InitializeGlobal again re-reads the file and replaces both the error text
            ' and this flag.
            _GlobalInitialized = (_GlobalError = "")
            If ShowError AndAlso Not _GlobalInitialized Then
                MessageBox.Show(_GlobalError, _ProgramName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Sub

        Public Sub InitializePrivate()
            ReadUserChanges()
        End Sub

        ''' <summary>Reads the private file again when it exists; a faulty file leaves the defaults.</summary>
        Public Sub ReadUserChanges()
            ' The error text Load returns is dropped here, so objects handled before a failing
            ' section keep the values they read from the file.
            If IO.File.Exists(PrivateFileName) Then Load(PrivateFileName, _PrivateOptions)
        End Sub

        Public Sub SaveUserChanges()
            ' CreateDirectory does nothing when the folder exists; it must run before Save so that
            ' a first save into a new folder succeeds.
            IO.Directory.CreateDirectory(PrivatePath)
            ' Writes one element per private option object, in the order the objects were added,
            ' so ReadUserChanges can find each section by its class name.
            Dim root As New XElement(_ProgramName, _PrivateOptions.Select(Function(o) ToXml(o)))
            root.Save(PrivateFileName)
        End Sub

        Private Function Load(ByVal FileName As String, ByVal Options As List(Of Object)) As String
            Dim root As XElement
            Try
                ' Any load failure, such as a missing file or malformed XML, is turned into an
                ' error message instead of being thrown.
                root = XElement.Load(FileName)
            Catch ex As Exception
                Return String.Format("{0} is no valid XML file: {1}", FileName, ex.Message)
            End Try
            ' The root name is compared case-sensitively and without its namespace.
            If root.Name.LocalName <> _ProgramName Then
                Return String.Format("{0}: root element {1} expected", FileName, _ProgramName)
            End If
            For Each optionObject As Object In Options
                ' Only the first child named after the object's class is read, so two option
                ' objects of the same class read the same section.
                Dim section As XElement = root.Element(optionObject.GetType().Name)
                If section Is Nothing Then Return String.Format("{0}: section {1} missing", FileName, optionObject.GetType().Name)
                Try
                    FromXml(section, optionObject)
                Catch ex As Exception
                    Return String.Format("{0}: error in section {1}: {2}", FileName, section.Name.LocalName, ex.Message)
                End Try
            Next
            Return ""
        End Function

        Private Shared Function BrowsableProperties(ByVal OptionObject As Object) As PropertyDescriptorCollection
            ' Properties without a Browsable attribute count as browsable, so only those marked
            ' Browsable(False) are skipped.
            Return TypeDescriptor.GetProperties(OptionObject, New Attribute() {BrowsableAttribute.Yes})
        End Function

        Private Shared Sub FromXml(ByVal Element As XElement, ByVal OptionObject As Object)
            For Each prop As PropertyDescriptor In BrowsableProperties(OptionObject)
                Dim valueElement As XElement = Element.Element(prop.Name)
                ' A property with no element in the section keeps its current value.
                If valueElement Is Nothing Then Continue For
                If GetType(IList).IsAssignableFrom(prop.PropertyType) Then
                    Dim list As IList = CType(prop.GetValue(OptionObject), IList)
                    ' The list instance comes from the property getter and is refilled in place.
                    ' The item type is the first generic argument, and it is created through its
                    ' parameterless constructor.
                    Dim itemType As Type = prop.PropertyType.GetGenericArguments()(0)
                    ' The list is cleared first, so an element with no matching children leaves an
                    ' empty list rather than the defaults.
                    list.Clear()
                    ' Children with any other name than the item class are ignored.
                    For Each itemElement As XElement In valueElement.Elements(itemType.Name)
                        Dim item As Object = Activator.CreateInstance(itemType)
                        FromXml(itemElement, item)
                        list.Add(item)
                    Next
                Else
                    ' The invariant culture makes a value such as 1.5 read the same on every
                    ' locale, matching what ToXml writes.
                    prop.SetValue(OptionObject, prop.Converter.ConvertFromInvariantString(valueElement.Value))
                End If
            Next
        End Sub

        Private Shared Function ToXml(ByVal OptionObject As Object) As XElement
            Dim element As New XElement(OptionObject.GetType().Name)
            For Each prop As PropertyDescriptor In BrowsableProperties(OptionObject)
                Dim value As Object = prop.GetValue(OptionObject)
                ' The list case is chosen by the property's current value, not its declared type
                ' as in FromXml.
                If TypeOf value Is IList Then
                    ' Each item becomes an element named after its own class, which is the name
                    ' FromXml looks up.
                    element.Add(New XElement(prop.Name, CType(value, IList).Cast(Of Object).Select(Function(item) ToXml(item))))
                Else
                    element.Add(New XElement(prop.Name, prop.Converter.ConvertToInvariantString(value)))
                End If
            Next
            Return element
        End Function

    End Class

End Namespace
