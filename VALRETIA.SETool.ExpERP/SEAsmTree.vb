' Walks a Solid Edge assembly's occurrence tree depth first, building an OccInfo tree that groups
' placements per parent and a dictionary with one OccElementInfo per distinct file, and calls
' delegates registered by the caller on each part and before and after each subassembly.
' TraverseOccurrenceTree resets the counters and state, seeds the top node and hands off to
' TraverseOccurrences. When FollowOccurrences is on, that method opens each subassembly's document
' and recurses into its Occurrences; otherwise it descends through SubOccurrences in
' TraverseSubOccurrences. Both walkers check the shared file dictionary before InfoToList adds to
' it, and this check decides first sightings, distinct-file counts and the unique assembly list.
' OccElementInfo.FollowOccurrences is a shared flag copied from the traverser at the start of each
' walk, and OccInfo reads it when deriving quantities.
Imports System
Imports System.Collections.Generic
Imports SolidEdgeAssembly_VALRETIA
Imports SolidEdgeFramework_VALRETIA
''' <summary>
''' Set the options and register delegates before calling TraverseOccurrenceTree. The results stay
''' readable through the read-only properties until the next traversal clears them.
''' </summary>
Friend Class SEAsmTree
   'Members
   Private _LeafDelegates As New List(Of OccActionDel)
   ''' <summary>
   ''' Pre-branch delegates run on a subassembly before its children are walked, and post-branch
   ''' delegates run after. Leaf delegates run on parts. Within each list the delegates run in the
   ''' order they were added, and the first one that returns False stops the rest.
   ''' </summary>
   Private _PreBranchDelegates As New List(Of OccActionDel)
   Private _PostBranchDelegates As New List(Of OccActionDel)
   ''' <summary>
   ''' The Obj variants receive the COM Occurrence itself instead of the OccInfo wrapper. They run
   ''' only after all OccInfo delegates of the same kind have returned True.
   ''' </summary>
   Private _LeafObjDelegates As New List(Of OccActionObjDel)
   Private _PreBranchObjDelegates As New List(Of OccActionObjDel)
   Private _PostBranchObjDelegates As New List(Of OccActionObjDel)
   ''' <summary>
   ''' Holds one OccElementInfo per distinct file, keyed by the lower-cased full file name, so the
   ''' same file reached through different paths or letter case maps to one entry.
   ''' </summary>
   Private _NodeDict As New Dictionary(Of String, OccElementInfo)
   Private _TopNode As OccInfo
   ''' <summary>
   ''' Collects subassembly nodes on their first sighting, ordered parent before child or child
   ''' before parent depending on UniqueAssembliesTopDown.
   ''' </summary>
   Private _UniqueAsmTopDownList As New List(Of OccInfo)
   Private _ProcessDocs As Boolean = False
   ''' <summary>
   ''' Counts occurrences whose file was not yet in _NodeDict. The Total counters below count every
   ''' occurrence met, repeats included.
   ''' </summary>
   Private _AsmOccCount As Integer = 0
   Private _LeafOccCount As Integer = 0
   Private _AsmTotalOccCount As Integer = 0
   Private _LeafTotalOccCount As Integer = 0
   ''' <summary>
   ''' Deepest level reached; the top assembly's direct occurrences are level 1.
   ''' </summary>
   Private _Levels As Integer = 0
   Private _TraverseAborted As Boolean = False
   Private _UniqueAssembliesTopDown As Boolean = True
   Private _VisitEachNode As Boolean = False
   Private _FollowOccurrences As Boolean = False
   ''' <summary>
   ''' Zero means no depth limit. Otherwise subassemblies at this level are reported to the
   ''' delegates but not descended into.
   ''' </summary>
   Private _MaxLevel As Integer = 0
   'Public interface
   Public Delegate Function OccActionDel(ByVal OccInfo As OccInfo) As Boolean   'event type declaration
   Public Delegate Function OccActionObjDel(ByVal OccObj As Occurrence) As Boolean   'event type declaration
   Public ReadOnly Property AsmOccCount() As Integer
      Get
         Return _AsmOccCount
      End Get
   End Property
   Public ReadOnly Property LeafOccCount() As Integer
      Get
         Return _LeafOccCount
      End Get
   End Property
   Public ReadOnly Property AsmTotalOccCount() As Integer
      Get
         Return _AsmTotalOccCount
      End Get
   End Property
   Public ReadOnly Property LeafTotalOccCount() As Integer
      Get
         Return _LeafTotalOccCount
      End Get
   End Property
   Public ReadOnly Property LevelCount() As Integer
      Get
         Return _Levels
      End Get
   End Property
   Public ReadOnly Property TraverseAborted() As Boolean
      Get
         Return _TraverseAborted
      End Get
   End Property
   ''' <summary>
   ''' Returns the live dictionary, which TraverseOccurrenceTree clears at the start of the next
   ''' walk.
   ''' </summary>
   Public ReadOnly Property FileInfos() As Dictionary(Of String, OccElementInfo)
      Get
         Return _NodeDict
      End Get
   End Property
   Public ReadOnly Property TopAsm() As OccInfo
      Get
         Return _TopNode
      End Get
   End Property
   ''' <summary>
   ''' Returns the live list, which is cleared at the start of each traversal.
   ''' </summary>
   Public ReadOnly Property UniqueAsmNodes() As List(Of OccInfo)
      Get
         Return _UniqueAsmTopDownList
      End Get
   End Property
   Public Property UniqueAssembliesTopDown() As Boolean
      Get
         Return _UniqueAssembliesTopDown
      End Get
      Set(ByVal Value As Boolean)
         _UniqueAssembliesTopDown = Value
      End Set
   End Property
   ''' <summary>
   ''' When False, delegates fire only for the first occurrence of each file, and a repeated
   ''' subassembly is not walked again. When True, every occurrence is reported and every branch is
   ''' walked.
   ''' </summary>
   Public Property VisitEachNode() As Boolean
      Get
         Return _VisitEachNode
      End Get
      Set(ByVal Value As Boolean)
         _VisitEachNode = Value
      End Set
   End Property
   ''' <summary>
   ''' Chooses between opening each subassembly's document and walking its Occurrences, or walking
   ''' SubOccurrences without opening child documents. The value is also copied to
   ''' OccElementInfo.FollowOccurrences, which changes how quantities are read.
   ''' </summary>
   Public Property FollowOccurrences() As Boolean
      Get
         Return _FollowOccurrences
      End Get
      Set(ByVal Value As Boolean)
         _FollowOccurrences = Value
      End Set
   End Property
   Public Property MaxLevel() As Integer
      Get
         Return _MaxLevel
      End Get
      Set(ByVal Value As Integer)
         _MaxLevel = Value
      End Set
   End Property
   Public Sub AddLeafDelegate(ByVal op As OccActionDel)
      _LeafDelegates.Add(op)
   End Sub
   Public Sub AddPreBranchDelegate(ByVal op As OccActionDel)
      _PreBranchDelegates.Add(op)
   End Sub
   Public Sub AddPostBranchDelegate(ByVal op As OccActionDel)
      _PostBranchDelegates.Add(op)
   End Sub
   Public Sub AddLeafObjDelegate(ByVal op As OccActionObjDel)
      _LeafObjDelegates.Add(op)
   End Sub
   Public Sub AddPreBranchObjDelegate(ByVal op As OccActionObjDel)
      _PreBranchObjDelegates.Add(op)
   End Sub
   Public Sub AddPostBranchObjDelegate(ByVal op As OccActionObjDel)
      _PostBranchObjDelegates.Add(op)
   End Sub
   ''' <summary>
   ''' The Add methods only append, so clear the lists before reusing the instance with a different
   ''' set of delegates.
   ''' </summary>
   Public Sub ClearAllDelegates()
      _LeafDelegates.Clear()
      _PreBranchDelegates.Clear()
      _PostBranchDelegates.Clear()
      _LeafObjDelegates.Clear()
      _PreBranchObjDelegates.Clear()
      _PostBranchObjDelegates.Clear()
   End Sub
   ''' <summary>
   ''' With a Nothing document, only the counters, the dictionary and the unique list are cleared.
   ''' </summary>
   Public Sub TraverseOccurrenceTree(ByRef TopAsmDoc As AssemblyDocument)
      Const Level As Integer = 0
      _NodeDict.Clear()
      _UniqueAsmTopDownList.Clear()
      _AsmOccCount = 0
      _LeafOccCount = 0
      _AsmTotalOccCount = 0
      _LeafTotalOccCount = 0
      _Levels = 0
      ' Copied into the shared flag before any node is built, because the OccElementInfo and
      ' OccInfo constructors read it while the tree is created.
      OccElementInfo.FollowOccurrences = FollowOccurrences
      If Not TopAsmDoc Is Nothing Then
         ' The top document gets its own dictionary entry, so a later occurrence of the same file
         ' counts as already seen.
         Dim WorkInfo As New OccElementInfo(TopAsmDoc)
         _NodeDict.Add(WorkInfo.OccFullFileName.ToLower, WorkInfo)
         ' Level 0 with an empty path. The level-0 constructor names this node after the top file,
         ' and that name begins every child path.
         _TopNode = New OccInfo(WorkInfo, 0, "")
         Dim TopAsmOccur As Occurrences
         TopAsmOccur = TopAsmDoc.Occurrences
         ' Top-down mode puts the top node first, and the matching check after the walk adds it
         ' last in bottom-up mode, so it appears exactly once.
         If UniqueAssembliesTopDown Then _UniqueAsmTopDownList.Add(_TopNode)
         ' TraverseOccurrences returns False only when some delegate returned False.
         _TraverseAborted = Not TraverseOccurrences(TopAsmOccur, Level, _TopNode)
         If Not UniqueAssembliesTopDown Then _UniqueAsmTopDownList.Add(_TopNode)
         ' Only the collection is released here; TopAsmDoc is not released.
         ReleaseCOM(TopAsmOccur)
      End If
   End Sub
   ''' <summary>
   ''' Walks one Occurrences collection at depth Level+1 under ParentInfo and returns False as soon
   ''' as any delegate, here or deeper, returns False. The caller releases ThisOccurrences; each
   ''' item is released after use.
   ''' </summary>
   Private Function TraverseOccurrences(ByVal ThisOccurrences As Occurrences, ByVal Level As Integer, ByVal ParentInfo As OccInfo) As Boolean
      Dim Op1 As OccActionDel
      Dim Op2 As OccActionObjDel
      Dim Ok As Boolean
      Dim NextOccInfo As OccInfo
      Dim NextDocument As AssemblyDocument
      Dim NextOccurrences As Occurrences = Nothing
      Dim ThisOccurrence As Occurrence = Nothing
      NextDocument = Nothing
      Dim NodeFirstFound As Boolean = False
      ' Level is ByVal, so the increment gives this call's depth without changing the caller's
      ' value.
      Level += 1
      Ok = True
      If Level > _Levels Then _Levels = Level
      '
      For Each ThisOccurrence In ThisOccurrences
         'Byval the flag since it might be changed
         Dim WorkVisitEachNode As Boolean = _VisitEachNode
         Dim OccFileName As String = ThisOccurrence.OccurrenceFileName
         ' Every occurrence feeds the Total counters before the code decides whether it is a first
         ' sighting.
         If ThisOccurrence.Subassembly Then
            _AsmTotalOccCount += 1 'This is an occurrence, it will not count streamed ones
         Else
            _LeafTotalOccCount += 1 'This is an occurrence, it will not count .psm's
         End If
         ' This test must run before InfoToList adds the file to _NodeDict, or every occurrence
         ' would look already seen. NodeFirstFound is updated only on this path, so with
         ' VisitEachNode on it stays False and no subassembly enters the unique list from this
         ' method.
         If Not WorkVisitEachNode Then
            NodeFirstFound = Not _NodeDict.ContainsKey(OccFileName.ToLower)
            WorkVisitEachNode = NodeFirstFound
         End If
         If ThisOccurrence.Subassembly Then
            '
            'Maintain the occurrence counts
            If _NodeDict.ContainsKey(OccFileName.ToLower) Then
               ' A repeat of a known file increments that file's TotalOccCount, which starts at 1;
               ' a new file increments the distinct counter instead. Example: a BOM-included
               ' subassembly placed three times ends with TotalOccCount 3 and adds 1 to
               ' _AsmOccCount.
               Dim OccElmnt = _NodeDict.Item(OccFileName.ToLower)
               OccElmnt.TotalOccCount += 1
            Else
               _AsmOccCount += 1
            End If
            '
            'Create the transfer element
            NextOccInfo = InfoToList(ThisOccurrence, Level, ParentInfo)
            ' NextOccInfo is Nothing when the occurrence is excluded from the BOM, and the pre-
            ' and post-branch delegates still receive it in that case.
            If WorkVisitEachNode Then
               '
               'Pre branch delegates
               For Each Op1 In _PreBranchDelegates
                  Ok = Op1(NextOccInfo)
                  If Not Ok Then Exit For
               Next
               If Ok Then
                  ' Object delegates run only if every OccInfo delegate returned True.
                  For Each Op2 In _PreBranchObjDelegates
                     Ok = Op2(ThisOccurrence)
                     If Not Ok Then Exit For
                  Next
               End If
               '
               'Dive deeper unless this is a copy, left out of the BOM or not loaded, then skip it
               If Ok And (_MaxLevel = 0 Or Level < _MaxLevel) AndAlso NextOccInfo IsNot Nothing AndAlso NextOccInfo.OccElement.IsValid Then
                  'The next ok status is the result of processing the contents of the assembly
                  If UniqueAssembliesTopDown And NodeFirstFound Then _UniqueAsmTopDownList.Add(NextOccInfo)
                  ' This branch is reached only when Ok is True, the depth is below MaxLevel (or
                  ' MaxLevel is 0), the occurrence is in the BOM and its element is valid.
                  ' Top-down mode adds the unique node only inside that condition. Example: with
                  ' MaxLevel 2, a level-1 subassembly is walked, while its level-2 subassemblies
                  ' are reported but not opened and are not added in top-down mode.
                  If _FollowOccurrences Then
                     'WARNING GETS DOCUMENT
                     NextDocument = ThisOccurrence.OccurrenceDocument
                     ' Opening the document lets the same method walk the subassembly's own
                     ' Occurrences. Both COM objects are released as soon as the branch returns.
                     NextOccurrences = NextDocument.Occurrences
                     Ok = TraverseOccurrences(NextOccurrences, Level, NextOccInfo)
                     ReleaseCOM(NextOccurrences)
                     ReleaseCOM(NextDocument)
                  Else
                     ' Without following, the subassembly's contents are reached through the
                     ' occurrence's SubOccurrences, and OccurrenceDocument is not read here.
                     Ok = TraverseSubOccurrences(ThisOccurrence, Nothing, Level, NextOccInfo)
                  End If
               End If
               ' Post-branch delegates run only if the pre-branch delegates and the whole subtree
               ' succeeded.
               If Ok Then
                  '
                  'Post branch delegates
                  For Each Op1 In _PostBranchDelegates
                     Ok = Op1(NextOccInfo)
                     If Not Ok Then Exit For
                  Next
               End If
               If Ok Then
                  For Each Op2 In _PostBranchObjDelegates
                     Ok = Op2(ThisOccurrence)
                     If Not Ok Then Exit For
                  Next
               End If
               ' Bottom-up mode adds the node after its subtree and post delegates, whether or not
               ' the subtree was walked or a delegate failed.
               If Not UniqueAssembliesTopDown And NodeFirstFound AndAlso NextOccInfo IsNot Nothing Then _UniqueAsmTopDownList.Add(NextOccInfo)
            End If
         Else
            '
            'Maintain the occurrence counts
            If _NodeDict.ContainsKey(OccFileName.ToLower) Then
               ' Example: a BOM-included part placed four times in walked branches ends with
               ' TotalOccCount 4, adds 1 to _LeafOccCount and raises _LeafTotalOccCount by 4.
               Dim OccElmnt = _NodeDict.Item(OccFileName.ToLower)
               OccElmnt.TotalOccCount += 1
            Else
               _LeafOccCount += 1
            End If
            '
            'Create the transfer element
            NextOccInfo = InfoToList(ThisOccurrence, Level, ParentInfo)
            ' With VisitEachNode off, a repeated subassembly is walked only once. Example: two
            ' placements of a subassembly holding 4 bolts count 4 bolts, not 8.
            If WorkVisitEachNode Then
               '
               'Leaf delegates
               For Each Op1 In _LeafDelegates
                  Ok = Op1(NextOccInfo)
                  If Not Ok Then Exit For
               Next
               If Ok Then
                  For Each Op2 In _LeafObjDelegates
                     Ok = Op2(ThisOccurrence)
                     If Not Ok Then Exit For
                  Next
               End If
            End If
         End If
         ' Each item is released after its delegates and subtree are done and before the abort
         ' check, so an abort still frees the current occurrence.
         ReleaseCOM(ThisOccurrence)
         If Not Ok Then Exit For
      Next
      Return Ok
   End Function
   ''' <summary>
   ''' Same algorithm as TraverseOccurrences, applied to SubOccurrences. The callers set exactly one
   ''' of the first two arguments: an Occurrence for the entry level and a SubOccurrence for deeper
   ''' levels. This method fetches and releases its own collection and has no BOM or validity test
   ''' before descending.
   ''' </summary>
   Private Function TraverseSubOccurrences(ByVal ThisStartOccurrence As Occurrence, _
                                           ByVal ThisSubOccurrence As SubOccurrence, _
                                           ByVal Level As Integer, ByVal ParentInfo As OccInfo) As Boolean
      Dim Op1 As OccActionDel
      Dim Op2 As OccActionObjDel
      Dim Ok As Boolean
      Dim NextOccInfo As OccInfo
      Dim NextOccurrences As SubOccurrences = Nothing
      Dim ThisOccurrence As SubOccurrence = Nothing
      Dim NodeFirstFound As Boolean = False
      Level += 1
      Ok = True
      If Level > _Levels Then _Levels = Level
      '
      If Not ThisStartOccurrence Is Nothing Then
         ' Entry from an Occurrence reached in TraverseOccurrences.
         NextOccurrences = ThisStartOccurrence.SubOccurrences
      Else
         ' Deeper levels recurse from the sub-occurrence found one level up.
         NextOccurrences = ThisSubOccurrence.SubOccurrences
      End If
      '
      For Each ThisOccurrence In NextOccurrences
         'Byval the flag since it might be changed
         Dim WorkVisitEachNode As Boolean = VisitEachNode
         Dim OccFileName As String = ThisOccurrence.SubOccurrenceFileName
         If ThisOccurrence.Subassembly Then
            _AsmTotalOccCount += 1 'This is an occurrence, it will not count streamed ones
         Else
            _LeafTotalOccCount += 1 'This is an occurrence, it will not count .psm's
         End If
         ' The first-sighting logic here is the same as in TraverseOccurrences and likewise must
         ' run before InfoToList updates _NodeDict.
         If Not WorkVisitEachNode Then
            NodeFirstFound = Not _NodeDict.ContainsKey(OccFileName.ToLower)
            WorkVisitEachNode = NodeFirstFound
         End If
         If ThisOccurrence.Subassembly Then
            If _NodeDict.ContainsKey(OccFileName.ToLower) Then
               Dim OccElmnt = _NodeDict.Item(OccFileName.ToLower)
               OccElmnt.TotalOccCount += 1
            Else
               _AsmOccCount += 1
            End If
            '
            'Create the transfer element
            NextOccInfo = InfoToList(ThisOccurrence, Level, ParentInfo)
            If WorkVisitEachNode Then
               '
               'Pre branch delegates
               For Each Op1 In _PreBranchDelegates
                  Ok = Op1(NextOccInfo)
                  If Not Ok Then Exit For
               Next
               If Ok Then
                  For Each Op2 In _PreBranchObjDelegates
                     ' ThisAsOccurrence gives the sub-occurrence as an Occurrence, so the same
                     ' object delegates serve both walkers.
                     Ok = Op2(ThisOccurrence.ThisAsOccurrence)
                     If Not Ok Then Exit For
                  Next
               End If
               '
               'Dive deeper unless this is a copy, then skip it
               If Ok And (_MaxLevel = 0 Or Level < _MaxLevel) Then
                  'The next ok status is the result of processing the contents of the assembly
                  Ok = TraverseSubOccurrences(Nothing, ThisOccurrence, Level, NextOccInfo)
               End If
               If Ok Then
                  '
                  'Post branch delegates
                  For Each Op1 In _PostBranchDelegates
                     Ok = Op1(NextOccInfo)
                     If Not Ok Then Exit For
                  Next
               End If
               If Ok Then
                  For Each Op2 In _PostBranchObjDelegates
                     Ok = Op2(ThisOccurrence.ThisAsOccurrence)
                     If Not Ok Then Exit For
                  Next
               End If
               ' Added after the subtree regardless of UniqueAssembliesTopDown, and only on a
               ' first sighting, which requires VisitEachNode to be off.
               If NodeFirstFound Then _UniqueAsmTopDownList.Add(NextOccInfo)
            End If
         Else
            If _NodeDict.ContainsKey(OccFileName.ToLower) Then
               Dim OccElmnt = _NodeDict.Item(OccFileName.ToLower)
               OccElmnt.TotalOccCount += 1
            Else
               _LeafOccCount += 1
            End If
            '
            'Create the transfer element
            NextOccInfo = InfoToList(ThisOccurrence, Level, ParentInfo)
            If WorkVisitEachNode Then
               '
               'Leaf delegates
               For Each Op1 In _LeafDelegates
                  Ok = Op1(NextOccInfo)
                  If Not Ok Then Exit For
               Next
               If Ok Then
                  For Each Op2 In _LeafObjDelegates
                     Ok = Op2(ThisOccurrence.ThisAsOccurrence)
                     If Not Ok Then Exit For
                  Next
               End If
            End If
         End If
         ReleaseCOM(ThisOccurrence)
         If Not Ok Then Exit For
      Next
      ' Released here because this method fetched the collection itself.
      ReleaseCOM(NextOccurrences)
      Return Ok
   End Function
   'since occurrences and suboccurrences have no common interface, duplicate the code
   Private Function InfoToList(ByVal ThisOcc As Occurrence, ByVal Level As Integer, ByVal ParentInfo As OccInfo) As OccInfo
      ' Returns Nothing for occurrences excluded from the BOM, so they enter neither the
      ' dictionary nor the tree. Otherwise it reuses or creates the file's OccElementInfo and
      ' attaches a new OccInfo to ParentInfo.
      Dim NextNode As OccElementInfo = Nothing
      Dim NextOcc As OccInfo = Nothing
      If ThisOcc.IncludeInBom Then
         If Not _NodeDict.ContainsKey(ThisOcc.OccurrenceFileName.ToLower) Then
            NextNode = New OccElementInfo(ThisOcc, Level)
            ' An element with no file name, for example when reading it threw, is kept out of the
            ' dictionary.
            If NextNode.OccFullFileName <> String.Empty Then _NodeDict.Add(NextNode.OccFullFileName.ToLower, NextNode)
         Else
            ' A reused element keeps the level at which its file was first found.
            NextNode = _NodeDict.Item(ThisOcc.OccurrenceFileName.ToLower)
         End If
         NextOcc = New OccInfo(ThisOcc, NextNode, Level, ParentInfo)
         '
         'Add the occurrence, putting the total occurrence count in the occurrence
         If ParentInfo.Children.ContainsKey(NextNode.OccFullFileName) Then
            Dim UpdateOccc As OccInfo
            ' Children are keyed by full file name without lower-casing, one entry per file. A
            ' repeat increments the stored entry's OccCount and adds its quantity through Add, and
            ' the new OccInfo is returned but not stored. Example: three placements of one part
            ' under a parent leave one child with OccCount 3 and Quantity 3 when each quantity is
            ' 1.
            UpdateOccc = ParentInfo.Children.Item(NextNode.OccFullFileName)
            UpdateOccc.OccCount += 1
            ParentInfo.Children.Item(NextNode.OccFullFileName).Add(NextOcc)
         Else
            ParentInfo.Children.Add(NextNode.OccFullFileName, NextOcc)
         End If
      End If
      Return NextOcc
   End Function
   ''' <summary>
   ''' SubOccurrence counterpart with no BOM filter, so it always returns a node and adds every new
   ''' file to the dictionary.
   ''' </summary>
   Private Function InfoToList(ByVal ThisOcc As SubOccurrence, ByVal Level As Integer, ByVal ParentInfo As OccInfo) As OccInfo
      Dim NextNode As OccElementInfo = Nothing
      Dim NextOcc As OccInfo = Nothing
      If Not _NodeDict.ContainsKey(ThisOcc.SubOccurrenceFileName.ToLower) Then
         NextNode = New OccElementInfo(ThisOcc, Level)
         _NodeDict.Add(NextNode.OccFullFileName.ToLower, NextNode)
      Else
         NextNode = _NodeDict.Item(ThisOcc.SubOccurrenceFileName.ToLower)
      End If
      NextOcc = New OccInfo(ThisOcc, NextNode, Level, ParentInfo)
      '
      'Add the occurrence, putting the total occurrence count in the occurrence
      If ParentInfo.Children.ContainsKey(NextNode.OccFullFileName) Then
         Dim UpdateOccc As OccInfo
         UpdateOccc = ParentInfo.Children.Item(NextNode.OccFullFileName)
         UpdateOccc.OccCount += 1
         ParentInfo.Children.Item(NextNode.OccFullFileName).Add(NextOcc)
      Else
         ParentInfo.Children.Add(NextNode.OccFullFileName, NextOcc)
      End If
      Return NextOcc
   End Function
   ''' <summary>
   ''' Decrements the runtime wrapper's reference count for COM objects and ignores Nothing and
   ''' managed objects.
   ''' </summary>
   Private Sub ReleaseCOM(ByVal this As Object)
      If Not this Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(this) Then
         System.Runtime.InteropServices.Marshal.ReleaseComObject(this)
      End If
   End Sub
End Class   'SEAsmTree
''' <summary>
''' One node of the occurrence tree: a file placed under a parent, with totals for all placements of
''' that file under that parent, its path from the top and its children keyed by file.
''' </summary>
Public Class OccInfo
   'Contains the relative path from "this" occurrence to the asm file
   Private _OccCount As Integer
   ''' <summary>
   ''' Only the first OccInfo for each file is stored here; later placements are folded into it.
   ''' </summary>
   Private _Children As New Dictionary(Of String, OccInfo)
   Private _Parent As OccInfo = Nothing
   Private _OccElement As OccElementInfo = Nothing
   Private _OccName As String
   Private _AsmLevel As Integer = 0
   ''' <summary>
   ''' Slash-separated chain of ancestor names. It is empty for the top and "/" plus the top file
   ''' name for level-1 nodes.
   ''' </summary>
   Private _OccPath As String = ""
   Private _IncludeInBom As Boolean = True
   ''' <summary>
   ''' Integer count for ordinary items. It is 0 for non-graphic items when following occurrences
   ''' and for invalid elements; the non-graphic amount then lives in _QuantityValue.
   ''' </summary>
   Private _Quantity As Integer = 1
   Private _QuantityDescription As String = ""
   Private _QuantityValue As Double = 0.0
   'This constructor is called with only the element info and its level/occurrence path
   Public Sub New(ByVal OccElement As OccElementInfo, ByVal Level As Integer, ByVal OccPath As String)
      MyBase.New()
      _OccElement = OccElement
      _AsmLevel = Level
      _OccPath = OccPath
      ' Every node starts as one occurrence; InfoToList counts repeats under the same parent on
      ' the stored node.
      _OccCount = 1
      ' Only the top node takes its name here; deeper nodes get the occurrence's name from the
      ' calling constructor.
      If Level = 0 Then _OccName = OccElement.OccFileName
   End Sub
   'This constructor is called with four arguments to include a parent reference
   Public Sub New(ByVal ThisOcc As Occurrence, ByVal OccElement As OccElementInfo, ByVal Level As Integer, parent As OccInfo)
      ' The path is built from the parent's path and name before this node's name is set. Example:
      ' parent path "/Top.asm" with parent name "Sub:1" gives "/Top.asm/Sub:1".
      Me.New(OccElement, Level, parent.OccPath & "/" & parent.OccName)
      _OccName = ThisOcc.Name
      _OccPath = OccPath
      _Parent = parent
      'Except for Nongraphic parts, quanity is always one
      If Not OccElement Is Nothing Then
         ' Quantity rules: an invalid element gives 0. Without following it is 1. With following,
         ' a non-graphic item gives 0 with its value and description read, and any other item
         ' takes the occurrence's Quantity. A Nothing element keeps the default of 1.
         If OccElement.IsValid Then
            If OccElementInfo.FollowOccurrences Then
               If OccElement.IsNonGraphic Then
                  _Quantity = 0
                  ' Reading the non-graphic value or description may throw; the catch keeps
                  ' whatever was read before the failure.
                  Try
                     If OccElement.HasNonGraphicQuantity Then
                        _QuantityValue = ThisOcc.NongraphicQuantity
                        _QuantityDescription = ThisOcc.NongraphicDescription
                     Else
                        _QuantityDescription = ThisOcc.NongraphicDescription
                     End If
                  Catch ex As Exception
                     'Its ok if quantity is not present
                  End Try
               Else
                  _Quantity = ThisOcc.Quantity
               End If
            Else
               _Quantity = 1
            End If
         Else
            _Quantity = 0
         End If
      End If
      ' InfoToList builds nodes only for BOM-included occurrences, so nodes it creates hold True
      ' here.
      _IncludeInBom = ThisOcc.IncludeInBom
   End Sub
   'This constructor is called with four arguments to include a parent reference
   Public Sub New(ByVal ThisOcc As SubOccurrence, ByVal OccElement As OccElementInfo, ByVal Level As Integer, parent As OccInfo)
      ' SubOccurrence nodes keep Quantity 1 and IncludeInBom True, because nothing here reads them
      ' from the sub-occurrence.
      Me.New(OccElement, Level, parent.OccPath & "/" & parent.OccName)
      _OccName = ThisOcc.Name
      _OccPath = OccPath
      _Parent = parent
   End Sub
   ''' <summary>
   ''' Folds another placement of the same file under the same parent into this node. Non-graphic
   ''' items with a quantity add their values, other non-graphic items add nothing, and everything
   ''' else adds the integer Quantity.
   ''' </summary>
   Public Sub Add(ByVal NextOcc As OccInfo)
      If OccElementInfo.FollowOccurrences Then
         If OccElement.IsNonGraphic Then
            If OccElement.HasNonGraphicQuantity Then
               ' NextOcc.QuantityValue returns its stored value because its Quantity is 0.
               ' Example: values 2.5 and 1.5 sum to 4.0.
               _QuantityValue = _QuantityValue + NextOcc.QuantityValue 'Special case to avoid making a S(et)
            End If
         Else
            _Quantity += NextOcc.Quantity
         End If
      Else
         _Quantity += NextOcc.Quantity
      End If
   End Sub
   ''' <summary>
   ''' Example: a level-2 node named Bolt:1 seen three times under its parent gives
   ''' "2-&gt;Bolt:1(3)".
   ''' </summary>
   Public Overrides Function ToString() As String
      Return AsmLevel.ToString & "->" & _OccName & "(" & OccCount.ToString & ")"
   End Function
   Public Property OccCount() As Integer
      Get
         Return _OccCount
      End Get
      Set(ByVal Value As Integer)
         _OccCount = Value
      End Set
   End Property
   Public Property Children() As Dictionary(Of String, OccInfo)
      Get
         Return _Children
      End Get
      Set(ByVal Value As Dictionary(Of String, OccInfo))
         _Children = Value
      End Set
   End Property
   Public Property Parent() As OccInfo
      Get
         Return _Parent
      End Get
      Set(ByVal Value As OccInfo)
         _Parent = Value
      End Set
   End Property
   Public ReadOnly Property OccElement() As OccElementInfo
      Get
         Return _OccElement
      End Get
   End Property
   Public ReadOnly Property OccName() As String
      Get
         Return _OccName
      End Get
   End Property
   Public ReadOnly Property AsmLevel() As Integer
      Get
         Return _AsmLevel
      End Get
   End Property
   Public ReadOnly Property OccPath() As String
      Get
         Return _OccPath
      End Get
   End Property
   Public ReadOnly Property IncludeInBom() As Boolean
      Get
         Return _IncludeInBom
      End Get
   End Property
   Public ReadOnly Property Quantity() As Integer
      Get
         Return _Quantity
      End Get
   End Property
   Public ReadOnly Property QuantityDescription() As String
      Get
         Return _QuantityDescription
      End Get
   End Property
   Public Property QuantityValue() As Double
      Get
         ' Lets callers read one number for both kinds: the stored decimal value for zero-quantity
         ' nodes, and the integer Quantity otherwise.
         If Quantity = 0 Then
            Return _QuantityValue
         Else
            Return _Quantity
         End If
      End Get
      Set(ByVal Value As Double)
         ' Assigning adds to the stored value instead of replacing it.
         _QuantityValue += Value
      End Set
   End Property
End Class   'OccInfo
'An element in the tree
Public Class OccElementInfo
   ''' <summary>
   ''' Shared by all instances. When True, each constructor also stores the file's document in
   ''' NodeDocument.
   ''' </summary>
   Private Shared _GetOccDocuments As Boolean = False
   ''' <summary>
   ''' SEAsmTree sets this shared flag at the start of each traversal. It controls whether
   ''' non-graphic flags are read here and how OccInfo derives quantities.
   ''' </summary>
   Private Shared _FollowOccurrences As Boolean = False
   ''' <summary>
   ''' False when reading the occurrence threw. OccError then holds the message, and
   ''' TraverseOccurrences does not descend through the element.
   ''' </summary>
   Private _IsValid As Boolean
   Private _OccError As String = ""
   Private _OccFullFileName As String
   Private _OccFileName As String
   Private _TotalOccCount As Integer 'Updated as we go
   Private _IsAssembly As Boolean
   Private _IsNonGraphic As Boolean
   Private _HasNonGraphicQuantity As Boolean
   ''' <summary>
   ''' Level of the occurrence that created this entry; 0 for the top.
   ''' </summary>
   Private _AsmLevelFirstFound As Integer = 0
   Private _NodeDocument As SolidEdgeDocument
   Private _TransferElement As SETransferElement
   Public Shared Property GetOccDocuments() As Boolean
      Get
         Return _GetOccDocuments
      End Get
      Set(ByVal Value As Boolean)
         _GetOccDocuments = Value
      End Set
   End Property
   Public Shared Property FollowOccurrences() As Boolean
      Get
         Return _FollowOccurrences
      End Get
      Set(ByVal Value As Boolean)
         _FollowOccurrences = Value
      End Set
   End Property
   ''' <summary>
   ''' Constructor for the top document: it has no error handling and always marks the element valid
   ''' and an assembly.
   ''' </summary>
   Public Sub New(ByVal TopAsm As AssemblyDocument)
      MyBase.New()
      _IsAssembly = True 'Assume an assembly
      _HasNonGraphicQuantity = False
      _TotalOccCount = 1
      Me.IsValid = True
      _OccFullFileName = TopAsm.FullName
      _OccFileName = IO.Path.GetFileName(_OccFullFileName)
      If GetOccDocuments Then Me.NodeDocument = TopAsm
   End Sub
   Public Sub New(ByVal ThisOcc As Occurrence, ByVal Level As Integer)
      MyBase.New()
      ' Fields assigned before a failing COM call keep their values, so an invalid element may
      ' still carry a file name.
      Try
         _AsmLevelFirstFound = Level
         _OccFullFileName = ThisOcc.OccurrenceFileName
         _OccFileName = IO.Path.GetFileName(_OccFullFileName)
         _IsAssembly = ThisOcc.Subassembly
         _IsNonGraphic = False
         _HasNonGraphicQuantity = False
         ' Non-graphic flags are read only when following occurrences; otherwise they stay False.
         If FollowOccurrences Then
            _IsNonGraphic = ThisOcc.IsNongraphic
            _HasNonGraphicQuantity = ThisOcc.HasNongraphicQuantity
         End If
         _TotalOccCount = 1
         If GetOccDocuments Then
            Me.NodeDocument = ThisOcc.OccurrenceDocument 'Warning creates a disk based document
         End If
         Me.IsValid = True
      Catch ex As Exception
         Me.IsValid = False
         Me.OccError = ex.Message
      End Try
   End Sub
   ''' <summary>
   ''' SubOccurrence counterpart. IsNonGraphic is never set here, so it stays False.
   ''' </summary>
   Public Sub New(ByVal thisOcc As SubOccurrence, ByVal Level As Integer)
      MyBase.New()
      Try
         _AsmLevelFirstFound = Level
         _OccFullFileName = thisOcc.SubOccurrenceFileName
         _OccFileName = IO.Path.GetFileName(_OccFullFileName)
         _IsAssembly = thisOcc.Subassembly
         _HasNonGraphicQuantity = False
         _TotalOccCount = 1
         If GetOccDocuments Then
            Me.NodeDocument = thisOcc.SubOccurrenceDocument 'Warning creates a disk based document
         End If
         Me.IsValid = True
      Catch ex As Exception
         Me.IsValid = False
         Me.OccError = ex.Message
      End Try
   End Sub
   Public Property IsValid() As Boolean
      Get
         Return _IsValid
      End Get
      Set(ByVal Value As Boolean)
         _IsValid = Value
      End Set
   End Property
   Public Property OccError() As String
      Get
         Return _OccError
      End Get
      Set(ByVal Value As String)
         _OccError = Value
      End Set
   End Property
   Public Property OccFullFileName() As String
      Get
         Return _OccFullFileName
      End Get
      Set(ByVal Value As String)
         _OccFullFileName = Value
      End Set
   End Property
   Public Property OccFileName() As String
      Get
         Return _OccFileName
      End Get
      Set(ByVal Value As String)
         _OccFileName = Value
      End Set
   End Property
   ''' <summary>
   ''' Starts at 1, and SEAsmTree increments it for each further occurrence of the same file, so it
   ''' counts placements only in branches that were actually walked.
   ''' </summary>
   Public Property TotalOccCount() As Integer
      Get
         Return _TotalOccCount
      End Get
      Set(ByVal Value As Integer)
         _TotalOccCount = Value
      End Set
   End Property
   Public Property IsAssembly() As Boolean
      Get
         Return _IsAssembly
      End Get
      Set(ByVal Value As Boolean)
         _IsAssembly = Value
      End Set
   End Property
   Public Property IsNonGraphic() As Boolean
      Get
         Return _IsNonGraphic
      End Get
      Set(ByVal Value As Boolean)
         _IsNonGraphic = Value
      End Set
   End Property
   Public Property HasNonGraphicQuantity() As Boolean
      Get
         Return _HasNonGraphicQuantity
      End Get
      Set(ByVal Value As Boolean)
         _HasNonGraphicQuantity = Value
      End Set
   End Property
   Public Property AsmLevelFirstFound() As Integer
      Get
         Return _AsmLevelFirstFound
      End Get
      Set(ByVal Value As Integer)
         _AsmLevelFirstFound = Value
      End Set
   End Property
   ''' <summary>
   ''' Filled only when GetOccDocuments was True at construction.
   ''' </summary>
   Public Property NodeDocument() As SolidEdgeDocument
      Get
         Return _NodeDocument
      End Get
      Set(ByVal Value As SolidEdgeDocument)
         _NodeDocument = Value
      End Set
   End Property
   Public Property TransferElement() As SETransferElement
      Get
         Return _TransferElement
      End Get
      Set(ByVal Value As SETransferElement)
         _TransferElement = Value
      End Set
   End Property
End Class   'OccElementInfo
