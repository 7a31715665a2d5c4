' STAND-IN for the CAD host (Solid Edge): assemblies, occurrences, part constants and drafts, read
' from the stand-in's text model files (see SolidEdgeFramework.vb). Not the real host.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgeAssembly_VALRETIA

    Public Class AssemblyDocument
        Inherits SolidEdgeDocument
        Private _Occurrences As Occurrences

        Friend Sub New()
        End Sub

        ''' <summary>One occurrence per Occurrence= line, in file order.</summary>
        Public ReadOnly Property Occurrences As Occurrences
            Get
                If _Occurrences Is Nothing Then
                    Dim list As New List(Of Occurrence)
                    For Each line As String In OccurrenceLines
                        list.Add(New Occurrence(Me, line, list.Count + 1))
                    Next
                    _Occurrences = New Occurrences(list)
                End If
                Return _Occurrences
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Items are indexed from 0 here, as in any ReadOnlyCollection, while the host's Occurrences
    ''' collection counts from 1. A loop written against one of them is off by one on the other.
    ''' </summary>
    Public Class Occurrences
        Inherits ReadOnlyCollection(Of Occurrence)

        Friend Sub New(ByVal Items As IList(Of Occurrence))
            MyBase.New(Items)
        End Sub
    End Class

    Public Class Occurrence
        Private ReadOnly _Assembly As AssemblyDocument
        Private ReadOnly _FileName As String
        Private ReadOnly _Name As String
        Private _IncludeInBom As Boolean = True
        Private _IsNongraphic As Boolean
        Private _HasNongraphicQuantity As Boolean
        Private _NongraphicQuantity As Double
        Private _NongraphicDescription As String = ""

        Friend Sub New(ByVal Assembly As AssemblyDocument, ByVal Line As String, ByVal Index As Integer)
            Dim parts As String() = Line.Split(";"c)
            _Assembly = Assembly
            _FileName = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Assembly.FullName), parts(0).Trim()))
            _Name = Path.GetFileName(_FileName) & ":" & Index
            For Each opt As String In parts.Skip(1)
                Dim keyValue As String() = opt.Split(New Char() {"="c}, 2)
                Select Case keyValue(0).Trim().ToLowerInvariant()
                    Case "nobom"
                        _IncludeInBom = False
                    Case "quantity"
                        _IsNongraphic = True
                        _HasNongraphicQuantity = True
                        _NongraphicQuantity = Double.Parse(keyValue(1), CultureInfo.InvariantCulture)
                    Case "unit"
                        _IsNongraphic = True
                        _NongraphicDescription = keyValue(1).Trim()
                    Case Else
                        Throw New InvalidDataException(String.Format("{0}: unknown occurrence option {1}", Assembly.FullName, opt))
                End Select
            Next
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property OccurrenceFileName As String
            Get
                Return _FileName
            End Get
        End Property

        Public ReadOnly Property Subassembly As Boolean
            Get
                Return Path.GetExtension(_FileName).Equals(".asm", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>The referenced document; a missing file throws.</summary>
        Public ReadOnly Property OccurrenceDocument As SolidEdgeDocument
            Get
                Return _Assembly.Parent.GetDocument(_FileName)
            End Get
        End Property

        Public ReadOnly Property IncludeInBom As Boolean
            Get
                Return _IncludeInBom
            End Get
        End Property

        ''' <summary>A graphic occurrence is one piece; a non-graphic one counts by its quantity.</summary>
        Public ReadOnly Property Quantity As Integer
            Get
                Return If(_IsNongraphic, 0, 1)
            End Get
        End Property

        Public ReadOnly Property IsNongraphic As Boolean
            Get
                Return _IsNongraphic
            End Get
        End Property

        Public ReadOnly Property HasNongraphicQuantity As Boolean
            Get
                Return _HasNongraphicQuantity
            End Get
        End Property

        Public ReadOnly Property NongraphicQuantity As Double
            Get
                Return _NongraphicQuantity
            End Get
        End Property

        Public ReadOnly Property NongraphicDescription As String
            Get
                Return _NongraphicDescription
            End Get
        End Property

        ''' <summary>The occurrences of a subassembly, seen from this occurrence.</summary>
        Public ReadOnly Property SubOccurrences As SubOccurrences
            Get
                Dim subAsm As AssemblyDocument = CType(OccurrenceDocument, AssemblyDocument)
                Return New SubOccurrences(subAsm.Occurrences.Select(Function(occ) New SubOccurrence(occ)).ToList())
            End Get
        End Property
    End Class

    Public Class SubOccurrences
        Inherits ReadOnlyCollection(Of SubOccurrence)

        Friend Sub New(ByVal Items As IList(Of SubOccurrence))
            MyBase.New(Items)
        End Sub
    End Class

    Public Class SubOccurrence
        Private ReadOnly _Occurrence As Occurrence

        Friend Sub New(ByVal Occ As Occurrence)
            _Occurrence = Occ
        End Sub

        Public ReadOnly Property ThisAsOccurrence As Occurrence
            Get
                Return _Occurrence
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _Occurrence.Name
            End Get
        End Property

        Public ReadOnly Property SubOccurrenceFileName As String
            Get
                Return _Occurrence.OccurrenceFileName
            End Get
        End Property

        Public ReadOnly Property Subassembly As Boolean
            Get
                Return _Occurrence.Subassembly
            End Get
        End Property

        Public ReadOnly Property SubOccurrenceDocument As SolidEdgeDocument
            Get
                Return _Occurrence.OccurrenceDocument
            End Get
        End Property

        Public ReadOnly Property SubOccurrences As SubOccurrences
            Get
                Return _Occurrence.SubOccurrences
            End Get
        End Property
    End Class

End Namespace

Namespace SolidEdgePart_VALRETIA

    Public Enum PartGlobalConstants
        MaterialName = 3
    End Enum

    Public Enum SheetMetalGlobalConstants
        SheetThickness = 4
    End Enum

End Namespace

Namespace SolidEdgeDraft_VALRETIA

    Public Class DraftDocument
        Inherits SolidEdgeDocument

        Friend Sub New()
        End Sub
    End Class

End Namespace
