' Builds a tree of block-mapping nodes from an XML scheme and reads logical blocks through that
' tree. LoadScheme parses the document and hands each top-level node to loadNode, which picks a
' node type from the element name, checks its attributes and recursively attaches the loaded child
' elements in document order; data elements become LeafNode objects whose disk source comes from
' ParseSource. A read starts at the root's TryGetBlock, which turns the logical index into a child
' position and a child-local index, down to a LeafNode that reads one sector at its offset.
' CyclicNode and PairedNode rebuild an unreadable block by XORing the same offset on the other
' children; SwitchNode and GridNode retry alternative children and remember which one last worked.
' Signature and WriteXml walk the same tree, to fingerprint it or to write it back as XML.
Option Strict On
Option Explicit On

Imports System.Xml

Module SchemeLoader

    ''' <summary>
    ''' Finds the special columns of one row for PairedNode, which passes its own fields and its
    ''' failRead flag as deterministic. It returns the base column lastBi and sets colX and colY
    ''' from it. When shift is neither 1 nor count-1, colX and colY both equal lastBi, so the caller
    ''' only has one column to step over.
    ''' </summary>
    Friend Function ComputeSlot(ByVal count As Long, ByVal row As Long, ByVal origin As Long, ByVal shift As Long, ByVal stride As Long, ByVal skew As Long, ByVal deterministic As Boolean, ByRef colX As Long, _
             ByRef colY As Long) As Long

        Dim p As Long = count

        Dim numG As Long
        Dim lastBi As Long
        If deterministic = False Then
            ' numG counts how many rotation steps have happened by this row. With stride 1 and
            ' skew 1 it equals row; with stride 2 and skew 1, rows 0, 1, 2, 3 give 0, 1, 1, 2, so
            ' the column moves every second row and skew sets where the groups start.
            numG = (row - skew + stride) \ stride
            ' VB Mod keeps the sign of the dividend, so lastBi stays in 0..p-1 only while origin +
            ' shift*numG is not negative.
            lastBi = (origin + shift * numG) Mod p
        Else
            ' The deterministic layout ignores stride and skew and advances two shift steps per
            ' row. Example: p=5, origin 0, shift 1, row 3 gives 6 Mod 5 = 1, and the shift=1
            ' adjustment below makes it 2.
            Dim numR As Long = row * 2
            lastBi = (origin + shift * numR) Mod p
            If (shift = 1) Then '// first col doesn't have the diagonal
                lastBi += 1
            End If
            If (shift = (p - 1)) Then '// last col is special
                lastBi -= 1
            End If
        End If

        ' Both columns start at lastBi and only split when shift is 1 or p-1. Example: p=5, lastBi
        ' 0, shift 1 gives colX = (0-1+5) Mod 5 = 4 and colY = 0; with shift 4 and lastBi 4, colY
        ' becomes 5 and wraps to 0 below.
        colY = lastBi : colX = lastBi
        If shift = (p - 1) Then
            colY += 1
        End If
        If shift = 1 Then
            colX = colX - 1 + p
        End If
        ' The Mod wraps colY back into range when the shift=p-1 step pushes it to p; adding p
        ' before reducing colX keeps it from going negative when lastBi is 0.
        colY = colY Mod p
        colX = colX Mod p
        ' The returned value is not reduced again, so after the deterministic +1 it can equal p;
        ' PairedNode uses it only inside a further Mod.
        Return lastBi
    End Function

    ''' <summary>
    ''' Maps an id attribute to a disk source. An empty id gives Constants.EmptyDisk. An id whose
    ''' first four characters match the device prefix opens a physical disk or a volume;
    ''' anything else is opened as a file path.
    ''' </summary>
    Friend Function ParseSource(ByVal path As String) As DiskAccess.DiskBase

        Dim source As DiskAccess.DiskBase = Nothing

        ' In VB a string compared with = treats Nothing as empty, so a Nothing id also gets the
        ' shared empty disk.
        If path = String.Empty Then
            Return Constants.EmptyDisk
        End If

        ' Left returns the whole string when it is shorter than four characters, so short ids
        ' never match here and are opened as files.
        If Left(path, 4) = ResourceStringReader.GetResourceString(-2003450555) Then
            If Utilities.StartsWithKnownPrefix(path) Then
                ' Ids accepted by Utilities.StartsWithKnownPrefix lose their first 17 characters;
                ' the remainder is what PhysicalDisk receives.
                source = New SmartNative.PhysicalDisk(Right(path, Len(path) - 17))
            ElseIf CStr(path(5)) = ResourceStringReader.GetResourceString(-2003449089) Then
                source = New Volumes.VolumeDisk(CStr(path(4)))
            Else
                Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439388))
            End If
        Else
            ' Everything that does not start with the device prefix is treated as a file path.
            source = New FileDisk(path)
        End If

        Return source

    End Function

    ''' <summary>
    ''' Builds one node from an element and then all of its descendants. It returns Nothing when the
    ''' name matches none of the cases, before looking at children. A parent turns a Nothing child
    ''' into an exception, so unknown elements are only tolerated at top level, where LoadScheme
    ''' skips them.
    ''' </summary>
    Private Function loadNode(ByVal n As Xml.XmlNode) As SchemeNode

        Dim r As SchemeNode = Nothing

        Logger.Enter(n.Name)

        Select Case n.Name.ToLower

            Case ResourceStringReader.GetResourceString(-2003439408)
                ' == check
                '   attributes: order

                Dim order As Long
                ' order stays 0 when the attribute is absent, which the check below rejects. CLng
                ' throws on text that is not a number.
                order = 0

                ' Attribute names are lowered before comparing, so spellings differing only in
                ' case all match and the last one in document order wins.
                For i As Integer = 0 To n.Attributes.Count - 1
                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003448464) Then
                        order = CLng(n.Attributes(i).Value)
                    End If
                Next

                '   childnodes: at least two nodes

                If order = 0 Then
                    ' Only zero is rejected here; a negative order passes and RepeatNode's
                    ' constructor raises it to 1.
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439420))
                End If
                If n.ChildNodes.Count < 2 Then
                    ' The count covers every XML child node and is taken before any child is
                    ' loaded; a child that loadNode cannot build still fails later when children
                    ' are processed.
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439455))
                End If
                ' Only the node is created here; its children are attached after the Select, in
                ' the shared loop at the end.
                r = New RepeatNode(order)

            ' One case serves both element names. n.Name is tested again below to choose the child
            ' minimum and whether a CyclicNode or a PairedNode is built.
            Case ResourceStringReader.GetResourceString(-2003439486), ResourceStringReader.GetResourceString(-2003439242)
                ' == chunk or complex chunk
                '   attributes: cnt, type, b, c, bstep, cstep, mode, promiseDist

                Dim order As Long
                order = 0

                Dim b As Long
                b = 0
                Dim c As Long
                c = 0
                Dim bstep As Long
                bstep = 1
                Dim cstep As Long
                ' -1 marks cstep as not given; after the loop it is replaced by bstep, so a
                ' missing cstep makes Skew equal Stride.
                cstep = -1
                Dim mode As Boolean = False
                Dim type As SyncMode
                type = SyncMode.Async
                Dim promiseDist As PivotSide = PivotSide.Ptop

                For i As Integer = 0 To n.Attributes.Count - 1

                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003448464) Then
                        order = CLng(n.Attributes(i).Value)
                    End If

                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003438978) Then
                        ' The type value is trimmed and lowered; a value matching neither string
                        ' leaves the default Async without any error.
                        If n.Attributes(i).Value.ToLower.Trim = ResourceStringReader.GetResourceString(-2003438734) Then
                            type = SyncMode.Async
                        End If
                        If n.Attributes(i).Value.ToLower.Trim = ResourceStringReader.GetResourceString(-2003438727) Then
                            type = SyncMode.Sync
                        End If
                    End If

                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003438746) Then
                        b = CLng(n.Attributes(i).Value)
                    End If

                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003438763) Then
                        c = CLng(n.Attributes(i).Value)
                    End If

                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003438774) Then
                        bstep = CLng(n.Attributes(i).Value)
                    End If
                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003438786) Then
                        cstep = CLng(n.Attributes(i).Value)
                    End If

                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003439254) Then
                        ' Unlike type, this value is neither lowered nor trimmed, so only the
                        ' exact spelling of the resource string sets mode to True.
                        mode = CBool(n.Attributes(i).Value = ResourceStringReader.GetResourceString(-2003439498))
                    End If
                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003439269) Then
                        ' Any value other than the one string, including an empty one, selects
                        ' Pbottom; only a missing attribute or that exact lowered value keeps
                        ' Ptop.
                        If n.Attributes(i).Value.ToLower <> ResourceStringReader.GetResourceString(-2003439278) Then
                            promiseDist = PivotSide.Pbottom
                        End If
                    End If

                Next

                '   childnodes: at least three (chunk) or four (complex chunk) entities

                If order = 0 Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439420))
                End If
                ' The minimum is three XML children for CyclicNode and four for PairedNode. And
                ' evaluates both sides, which is harmless here since both are plain comparisons.
                If (n.ChildNodes.Count < 3) And (n.Name.ToLower = ResourceStringReader.GetResourceString(-2003439486)) Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439289))
                End If
                If (n.ChildNodes.Count < 4) And (n.Name.ToLower = ResourceStringReader.GetResourceString(-2003439242)) Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439328))
                End If

                ' validate b, c

                If b < 0 Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439107))
                End If
                ' b becomes Origin and c becomes Shift, and each must be a child position from 0
                ' to ChildNodes.Count-1; all four range failures raise the same message. Example:
                ' with 4 children, b=4 is rejected while b=3 is accepted.
                If b >= n.ChildNodes.Count Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439107))
                End If

                If c < 0 Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439107))
                End If
                If c >= n.ChildNodes.Count Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439107))
                End If

                If cstep < 0 Then
                    ' Example: bstep=3 with no cstep gives Stride 3 and Skew 3, so numG =
                    ' (row-3+3)\3 = row\3 and the special column moves every third row.
                    cstep = bstep
                End If

                If n.Name.ToLower = ResourceStringReader.GetResourceString(-2003439486) Then

                    ' Argument order maps b to Origin, c to Shift, bstep to Stride and cstep to
                    ' Skew; promiseDist and mode are read but not used for this node.
                    r = New CyclicNode(order, b, c, type, bstep, cstep)

                ElseIf n.Name.ToLower = ResourceStringReader.GetResourceString(-2003439242) Then

                    ' PairedNode also receives promiseDist as its PivotSide and mode as failRead;
                    ' with failRead it asserts that Stride and Skew are both 1.
                    r = New PairedNode(order, b, c, type, promiseDist, bstep, cstep, mode)

                Else
                    ' The Case only admits the two names tested above, so this branch is not
                    ' reached; if it were, r would stay Nothing and loadNode would return Nothing.
                    Trace.Assert(False)
                End If

            Case ResourceStringReader.GetResourceString(-2003439128)
                ' == parity
                '   attributes: level, mode, promiseDist


                Dim order As Long
                order = 0
                Dim mode As ProximityKind
                mode = ProximityKind.Undefined
                ' Here promiseDist is a column spacing stored as a Long, not the PivotSide used by
                ' the chunk case.
                Dim promiseDist As Long
                promiseDist = 0

                For i As Integer = 0 To n.Attributes.Count - 1

                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003448464) Then
                        order = CLng(n.Attributes(i).Value)
                    End If

                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003439084) Then
                        promiseDist = CLng(n.Attributes(i).Value)
                    End If

                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003438978) Then
                        ' This value is lowered but not trimmed; anything unrecognised leaves mode
                        ' at Undefined, which is rejected below.
                        Select Case n.Attributes(i).Value.ToLower
                            Case ResourceStringReader.GetResourceString(-2003438995)
                                mode = ProximityKind.Near
                            Case ResourceStringReader.GetResourceString(-2003439137)
                                mode = ProximityKind.Promise
                        End Select
                    End If

                Next

                '   childnodes: at least three entities

                If order = 0 Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439155))
                End If
                If n.ChildNodes.Count < 3 Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439191))
                End If
                ' Nothing for an enum is its zero value, Undefined, so this rejects a missing type
                ' attribute or one with an unrecognised value.
                If mode = Nothing Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439227))
                End If
                ' Promise needs a non-zero spacing, because RoundNode shifts the second copy by
                ' it; Near does not read the spacing when looking up blocks.
                If (mode = ProximityKind.Promise) And (promiseDist = 0) Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003437980))
                End If

                r = New RoundNode(order, mode, promiseDist)

            Case ResourceStringReader.GetResourceString(-2003439527)
                ' == data
                '   attributes: id, offset, size

                Dim id As String
                ' A missing id stays empty, which ParseSource maps to Constants.EmptyDisk.
                id = String.Empty
                Dim offset As Long
                offset = 0
                Dim size As Long
                size = 0

                For i As Integer = 0 To n.Attributes.Count - 1
                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003439534) Then
                        id = n.Attributes(i).Value
                    End If

                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003439545) Then
                        offset = CLng(n.Attributes(i).Value)
                    End If

                    If n.Attributes(i).Name.ToLower = ResourceStringReader.GetResourceString(-2003439558) Then
                        size = CLng(n.Attributes(i).Value)
                    End If
                Next

                Dim n1 As DiskAccess.DiskBase
                ' ParseSource can also throw for a malformed device id; that exception leaves
                ' LoadScheme unchanged.
                n1 = ParseSource(id)

                If n1 Is Nothing Then
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003438018) + id)
                End If

                If size = 0 Then
                    ' A missing or zero size means the whole source, taken from GetSectorCount.
                    ' LeafNode asserts a positive size, so a source reporting no sectors trips
                    ' that assertion.
                    size = n1.GetSectorCount()
                End If

                ' offset is not checked against the source; a negative offset, or one that runs
                ' past the end, only shows up later as failed reads.
                r = New LeafNode(offset, size, n1)

        End Select

        If r Is Nothing Then
            ' Unrecognised elements give Nothing, and their own children are never examined.
            Return Nothing
        End If
        If n.ChildNodes Is Nothing Then
            Return r
        End If

        ' == process children

        For i As Integer = 0 To n.ChildNodes.Count - 1
            Dim r1 As SchemeNode
            ' Children are loaded depth-first and added in document order. That order matters
            ' because every node maps block indexes by child position.
            r1 = loadNode(n.ChildNodes(i))
            If r1 Is Nothing Then
                ' Inside a recognised element every child must load; one unknown child aborts the
                ' whole scheme.
                Throw New System.Exception(ResourceStringReader.GetResourceString(-2003438042))
            End If
            r.AddChild(r1)
        Next i

        Return r

    End Function

    ''' <summary>
    ''' Loads the XML from s through XmlDocument.Load, logs each top-level node with its attributes,
    ''' and returns the first top-level node that loadNode accepts, or Nothing when none does. Parse
    ''' and validation exceptions propagate to the caller.
    ''' </summary>
    Friend Function LoadScheme(ByVal s As String) As SchemeNode

        Dim doc As System.Xml.XmlDocument
        doc = New Xml.XmlDocument
        ' With no resolver, XmlDocument does not fetch external DTDs or entities while loading.
        doc.XmlResolver = Nothing
        doc.Load(s)
        ' Top-level nodes can include the XML declaration and comments besides the document
        ' element; those that match no case in loadNode return Nothing and the scan moves on.
        For i As Integer = 0 To doc.ChildNodes.Count - 1
            Dim xn As XmlNode
            xn = doc.ChildNodes(i)

            Logger.Write(ResourceStringReader.GetResourceString(-2003438071), _
                         xn.Name, _
                         xn.ChildNodes.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' attributes
            If xn.Attributes IsNot Nothing Then
                ' Only element nodes have an attribute collection; the check above skips nodes
                ' such as comments, where it is Nothing.
                For j As Integer = 0 To xn.Attributes.Count - 1
                    Logger.Write(ResourceStringReader.GetResourceString(-2003437832), _
                                 xn.Attributes(j).Name, _
                                 xn.Attributes(j).Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Next
            End If

            Dim d1 As SchemeNode
            ' An exception from loadNode ends the scan; the loop only moves on when a node gives
            ' Nothing.
            d1 = loadNode(xn)
            If d1 IsNot Nothing Then
                Return d1
            End If

        Next

        Return Nothing

    End Function


#Region " basic data types "

    ''' <summary>
    ''' Chooses how data columns are ordered within a row in CyclicNode and PairedNode; the loader
    ''' defaults to Async.
    ''' </summary>
    Friend Enum SyncMode As Integer
        Sync = 0
        Async = 1
    End Enum

    ''' <summary>
    ''' Undefined is the zero value, which loadNode detects by comparing with Nothing.
    ''' </summary>
    Friend Enum ProximityKind As Integer
        Undefined = 0
        Near = 1
        Promise = 2
    End Enum
#End Region

#Region " ECC "

    ''' <summary>
    ''' Holds the layout parameters shared by CyclicNode and PairedNode, which set the fields in
    ''' their constructors. Cycle is the run of consecutive blocks kept on one child, Origin the
    ''' starting special column, Shift how far that column moves per step, and Stride with Skew
    ''' decide which rows count as a step.
    ''' </summary>
    Friend MustInherit Class PatternNode
        Inherits SchemeNode

        ''' <summary>
        ''' With the defaults Stride 1 and Skew 1, numG equals row, so the special column advances
        ''' by Shift on every row.
        ''' </summary>
        Protected Cycle As Long = 1
        Protected Stride As Long = 1
        Protected Skew As Long = 1
        Protected Shift As Long = 0
        Protected Origin As Long = 0
        Protected Mode As SyncMode = SyncMode.Async

        Friend Function GetCycle() As Long
            Return Cycle
        End Function

        Friend Function GetShift() As Long
            Return Shift
        End Function

        Friend Function GetStride() As Long
            Return Stride
        End Function

        Friend Function GetSkew() As Long
            Return Skew
        End Function

        Friend Function GetOrigin() As Long
            Return Origin
        End Function

        Friend Function GetMode() As SyncMode
            Return Mode
        End Function

    End Class

    ''' <summary>
    ''' Spreads data over all but one child per row, the held-out child being the one the rebuild
    ''' path XORs away. The held-out column rotates by Shift as rows advance, starting at Origin.
    ''' </summary>
    Friend NotInheritable Class CyclicNode
        Inherits PatternNode

        Friend Sub New(ByVal cnt As Long, _
                       ByVal b1 As Long, ByVal c1 As Long, ByVal type1 As SyncMode, _
                       Optional ByVal rg_cnt As Long = 1, Optional ByVal ig_cnt As Long = 1)
            ' cnt becomes Cycle, the number of blocks per chunk. Zero or negative is clamped to 1,
            ' so the divisions in TryGetBlock never divide by zero.
            If cnt <= 0 Then
                cnt = 1
            End If
            Me.Cycle = cnt
            Me.Shift = c1
            Me.Origin = b1
            Me.Stride = rg_cnt
            Me.Skew = ig_cnt
            ' These are assertions only; loadNode already keeps b and c within the child count.
            Trace.Assert(Me.Origin >= 0)
            Trace.Assert(Me.Shift >= 0)
            Me.Mode = type1
        End Sub

        ''' <summary>
        ''' Every child is treated as if it were as small as the smallest child with a positive
        ''' capacity, and one child's worth per row is not data. Example: capacities 100, 100 and 80
        ''' give 80 * 2 = 160 blocks; with one child or none the result is 0.
        ''' </summary>
        Friend Overloads Overrides Function Capacity() As Long
            Dim bs As Long ' block size
            bs = 0
            If Me.Children.Count <= 1 Then
                Return 0
            End If
            For i As Integer = 0 To Me.Children.Count - 1
                bs = Math.Max(bs, Me.Children(i).Capacity)
            Next
            ' bs is now the size of the fattest child
            For i As Integer = 0 To Me.Children.Count - 1
                If Me.Children(i).Capacity <= 0 Then
                    Continue For
                End If
                bs = Math.Min(bs, Me.Children(i).Capacity)
            Next
            ' bs is now the size of the thinnest non-zero child (all
            ' children will be padded with zeroes up to the size of the
            ' fattest child)
            Return bs * (Me.Children.Count - 1)
        End Function

        ''' <summary>
        ''' Maps block_i to a row, a data column and an offset, then reads that child. If the read
        ''' fails, the block is rebuilt by reading the same offset on every other child and XORing
        ''' the buffers. Capacity is recomputed over the whole subtree on each call.
        ''' </summary>
        Friend Overloads Overrides Function TryGetBlock(ByVal block_i As Long, ByRef result As Buffers.DataBuffer) As Boolean
            result = Buffers.SharedBuffer
            If block_i < 0 Then
                Return False
            End If
            If block_i >= Me.Capacity Then
                Return False
            End If
            Dim children_cnt As Long
            children_cnt = Me.Children.Count
            If children_cnt <= 1 Then
                Return False
            End If
            ' Example: 4 children, Cycle 2, Origin 0, Shift 1, Stride 1, Skew 1, block 13:
            ' block_div 6, block_mod 1, row 6\3 = 2, numG 2 and lastBi (0+2) Mod 4 = 2.
            Dim block_div As Long = block_i \ Me.GetCycle
            Dim block_mod As Long = block_i Mod Me.GetCycle
            Dim row As Long = block_div \ (children_cnt - 1)
            Dim real_col As Long = 0
            Dim numG As Long = (row - Me.Skew + Me.Stride) \ Me.Stride
            Dim lastBi As Long = (Me.Origin + Me.Shift * numG) Mod children_cnt
            Select Case Me.Mode
                Case SyncMode.Async
                    ' Async counts data columns from 0 and steps over lastBi. With the numbers
                    ' above, data index 6 Mod 3 = 0 is below 2, so real_col is 0; index 2 would
                    ' become column 3.
                    If block_div Mod (children_cnt - 1) < lastBi Then
                        real_col = block_div Mod (children_cnt - 1)
                    Else
                        real_col = (block_div Mod (children_cnt - 1)) + 1
                    End If
                Case SyncMode.Sync
                    ' Sync starts right after lastBi and wraps. With the same numbers: (2+1+0) Mod
                    ' 4 = 3.
                    real_col = (lastBi + 1 + block_div Mod (children_cnt - 1)) Mod children_cnt
                Case Else
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003439100))
            End Select
            Trace.Assert(real_col >= 0)
            Trace.Assert(real_col < children_cnt)
            ' convert block_i to a ``generic'' block_i, ignoring
            ' the {RP, DG, IG} values and treating it as if everything
            ' were just {1, 1, 0}
            Dim src_block_i As Long
            ' All children use the same offset for a given row. With the example, 2*2+1 = 5, the
            ' same value whichever column is chosen.
            src_block_i = row * Me.GetCycle + block_mod
            ' return obtained result
            If Me.Children(CInt(real_col)).TryGetBlock(src_block_i, result) Then
                Return True
            End If
            ' try with all children
            Dim results(Me.Children.Count - 1) As Buffers.DataBuffer
            For i As Integer = LBound(results) To UBound(results)
                results(i) = Buffers.SharedBuffer
            Next
            ' Rebuilding needs every other child at this offset. One more failed read ends the
            ' attempt with False and no partial result.
            For i As Integer = 0 To Me.Children.Count - 1
                If i = real_col Then
                    Continue For
                End If
                ' try to recover a block from child ``i'' at offset
                ' ``src_block_i''.  Failure is still possible (e.g.
                ' if a child is smaller in size than its expected size,
                ' for which real_col is the largest index)
                If Me.Children(i).TryGetBlock(src_block_i, results(i)) = False Then
                    Return False
                End If
            Next
            ' XOR all the blocks together
            result = New Buffers.DataBuffer
            ' Bytes 0 to 511 of each buffer are XORed into a fresh DataBuffer, so the SharedBuffer
            ' assigned at the start is not written to.
            For i As Integer = 0 To Me.Children.Count - 1
                For which As Integer = 0 To 512 - 1
                    result.Bytes(which) = CByte(result.Bytes(which) Xor results(i).Bytes(which))
                Next which
            Next i
            Return True
        End Function

        ''' <summary>
        ''' The fields are joined with the resource separator in the order Cycle, Shift, Origin,
        ''' Stride, Skew, Mode. Because the tag and fields are always present, this result is never
        ''' empty, even when MyBase.Signature is empty for a descendant.
        ''' </summary>
        Friend Overloads Overrides Function Signature() As String
            Dim result As String
            result = ResourceStringReader.GetResourceString(-2003438878)
            result += Me.Cycle.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.Shift.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.Origin.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.Stride.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.Skew.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.Mode.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += MyBase.Signature
            Return result
        End Function
        Friend Overloads Overrides Function Summary() As String
            Return String.Format(ResourceStringReader.GetResourceString(-2003438890), _
                                  Me.Mode.ToString, Me.Children.Count, _
                                  Me.Cycle, Me.Origin, _
                                  Me.Shift, Me.Stride, Me.Skew)
        End Function

        ''' <summary>
        ''' The attributes use the same resource ids loadNode reads for order, type, b, c, bstep and
        ''' cstep, so Cycle, Origin, Shift, Stride and Skew land where the loader picks them up.
        ''' Children are written inside the element before it is closed.
        ''' </summary>
        Friend Overloads Overrides Sub WriteXml(ByVal xw As Xml.XmlTextWriter)
            xw.WriteStartElement(ResourceStringReader.GetResourceString(-2003438878))
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003448464))
            xw.WriteValue(Me.Cycle)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438978))
            Select Case Me.Mode
                Case SyncMode.Sync
                    xw.WriteValue(ResourceStringReader.GetResourceString(-2003438727))
                Case SyncMode.Async
                    xw.WriteValue(ResourceStringReader.GetResourceString(-2003438734))
                Case Else
                    Trace.Assert(False)
            End Select
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438746))
            xw.WriteValue(Me.Origin)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438763))
            xw.WriteValue(Me.Shift)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438774))
            xw.WriteValue(Me.Stride)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438786))
            xw.WriteValue(Me.Skew)
            xw.WriteEndAttribute()
            MyBase.WriteXml(xw)
            xw.WriteEndElement()
        End Sub
    End Class

    ''' <summary>
    ''' Stores every run of chunkSize blocks twice on different children. Near places the two copies
    ''' in consecutive slots; Promise places the second one a row lower and spacing columns over.
    ''' Reads try the first copy, then the second; nothing is XORed.
    ''' </summary>
    Friend NotInheritable Class RoundNode
        Inherits SchemeNode

        ''' <summary>
        ''' chunkSize is the run length kept together on one child; spacing is only used to place
        ''' the second copy in Promise mode.
        ''' </summary>
        Private chunkSize As Long = 1
        Private mode As ProximityKind
        Private spacing As Long = 0

        Friend Sub New(ByVal cnt As Long, _
                       ByVal m As ProximityKind, ByVal pd As Long)
            If cnt <= 0 Then
                cnt = 1
            End If
            Me.chunkSize = cnt
            Me.mode = m
            Me.spacing = pd
        End Sub

        Friend Overloads Overrides Function Summary() As String
            Return String.Format(ResourceStringReader.GetResourceString(-2003448385), _
                                  Me.GetKind(), Me.GetSpacing(), Me.Children.Count)
        End Function

        Friend Function GetSize() As Long
            Return Me.chunkSize
        End Function

        Friend Function GetKind() As ProximityKind
            Return Me.mode
        End Function

        Friend Function GetSpacing() As Long
            Return Me.spacing
        End Function

        ''' <summary>
        ''' Half of all slots are copies. Example: three children whose smallest positive capacity
        ''' is 10 give (10*3)\2 = 15 blocks; an odd total rounds down.
        ''' </summary>
        Friend Overloads Overrides Function Capacity() As Long
            Dim bs As Long ' block size
            bs = 0
            If Me.Children.Count <= 1 Then
                Return 0
            End If
            For i As Integer = 0 To Me.Children.Count - 1
                bs = Math.Max(bs, Me.Children(i).Capacity)
            Next
            ' bs is now the size of the fattest child
            For i As Integer = 0 To Me.Children.Count - 1
                If Me.Children(i).Capacity <= 0 Then
                    Continue For
                End If
                bs = Math.Min(bs, Me.Children(i).Capacity)
            Next
            ' bs is now the size of the thinnest non-zero child (all
            ' children will be padded with zeroes up to the size of the
            ' fattest child)
            Return (bs * Me.Children.Count) \ 2
        End Function

        Friend Overloads Overrides Function TryGetBlock(ByVal block_i As Long, ByRef result As Buffers.DataBuffer) As Boolean
            result = Buffers.SharedBuffer
            If block_i < 0 Then
                Return False
            End If
            If block_i >= Me.Capacity Then
                Return False
            End If
            Dim children_cnt As Long
            children_cnt = Me.Children.Count
            If children_cnt <= 1 Then
                Return False
            End If
            ' Example with 3 children, size 1 and block 4. Near: slot 8 gives column 2 and row 2.
            ' Promise: column 4 Mod 3 = 1 and row (4\3)*2 = 2, since data uses the even rows.
            Dim block_div As Long = block_i \ Me.GetSize
            Dim block_mod As Long = block_i Mod Me.GetSize
            Dim row As Long
            Dim real_col As Long
            Select Case Me.GetKind
                Case ProximityKind.Near
                    real_col = (block_div * 2) Mod children_cnt
                    row = (block_div * 2) \ children_cnt
                Case ProximityKind.Promise
                    real_col = block_div Mod children_cnt
                    row = (block_div \ children_cnt) * 2
                Case Else
                    ' The loader never builds Undefined, so this is not reached from a loaded
                    ' scheme; if it were, row and real_col would stay 0.
                    Trace.Assert(False)
            End Select
            ' convert block_i to a ``generic'' block_i, ignoring
            ' the {RP} values and treating it as if everything
            ' were just {1}
            Dim src_block_i As Long
            src_block_i = row * Me.GetSize + block_mod
            ' return obtained result
            If Me.Children(CInt(real_col)).TryGetBlock(src_block_i, result) Then
                Return True
            End If
            Select Case Me.GetKind
                Case ProximityKind.Near
                    ' The Near copy is the next slot, wrapping to column 0 of the next row. With
                    ' the example, column 3 wraps to column 0 of row 3.
                    real_col += 1
                    If real_col >= children_cnt Then
                        real_col = 0
                        row += 1
                    End If
                Case ProximityKind.Promise
                    ' The Promise copy is on the next row, spacing columns over. With spacing 1,
                    ' column 1 becomes column 2 on row 3.
                    real_col = (real_col + Me.GetSpacing) Mod children_cnt
                    row += 1
                Case Else
                    Trace.Assert(False)
            End Select
            ' Only the second copy is tried. If it also fails the read fails; no other child is
            ' consulted.
            src_block_i = row * Me.GetSize + block_mod
            ' return obtained result
            If Me.Children(CInt(real_col)).TryGetBlock(src_block_i, result) Then
                Return True
            End If
            Return False
        End Function

        Friend Overloads Overrides Function Signature() As String
            Dim result As String
            result = ResourceStringReader.GetResourceString(-2003448437)
            ' Fields are joined in the order chunkSize, spacing, mode, followed by the children's
            ' signature.
            result += Me.chunkSize.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.spacing.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.mode.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += MyBase.Signature
            Return result
        End Function

        Friend Overloads Overrides Sub WriteXml(ByVal xw As Xml.XmlTextWriter)
            xw.WriteStartElement(ResourceStringReader.GetResourceString(-2003448437))
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003448464))
            xw.WriteValue(Me.chunkSize)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438978))
            Select Case Me.mode
                Case ProximityKind.Near
                    xw.WriteValue(ResourceStringReader.GetResourceString(-2003438995))
                Case ProximityKind.Promise
                    xw.WriteValue(ResourceStringReader.GetResourceString(-2003439002))
                Case Else
                    Trace.Assert(False, ResourceStringReader.GetResourceString(-2003439020))
            End Select
            xw.WriteEndAttribute()
            ' The spacing goes under the same attribute id that loadNode reads for this element's
            ' promiseDist.
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003439084))
            xw.WriteValue(Me.spacing)
            xw.WriteEndAttribute()
            MyBase.WriteXml(xw)
            xw.WriteEndElement()
        End Sub
    End Class

    ''' <summary>
    ''' Stripes runs of unit consecutive blocks round-robin over the children, with no redundancy:
    ''' each block lives on exactly one child.
    ''' </summary>
    Friend NotInheritable Class RepeatNode
        Inherits SchemeNode

        Private unit As Long = 1

        Friend Sub New(ByVal cnt As Long)
            If cnt <= 0 Then
                cnt = 1
            End If
            Me.unit = cnt
        End Sub

        Friend Function GetUnit() As Long
            Return Me.unit
        End Function

        Friend Overloads Overrides Function TryGetBlock(ByVal block_i As Long, ByRef result As Buffers.DataBuffer) As Boolean
            result = Buffers.SharedBuffer
            ' The empty check runs first, so the modulo and division by Children.Count below never
            ' see zero.
            If Me.Children.Count = 0 Then
                Return False
            End If
            If block_i < 0 Then
                Return False
            End If
            If block_i >= Me.Capacity Then
                Return False
            End If
            Dim block_div As Long = block_i \ Me.GetUnit
            ' Example: 3 children, unit 4, block 13: block_div 3 gives column 0 and row 1, so the
            ' child offset is 1*4 + 13 Mod 4 = 5.
            Dim real_col As Long = block_div Mod Me.Children.Count
            Dim row As Long = block_div \ Me.Children.Count
            Dim src_block_i As Long = row * Me.GetUnit + block_i Mod Me.GetUnit
            Return Me.Children(CInt(real_col)).TryGetBlock(src_block_i, result)
        End Function

        Friend Overloads Overrides Function Signature() As String
            Return ResourceStringReader.GetResourceString(-2003448452) & Me.GetUnit.ToString & _
                   ResourceStringReader.GetResourceString(-2003448658) & MyBase.Signature
        End Function

        ''' <summary>
        ''' Every child is counted at the smallest positive capacity. The first child's value is
        ''' taken as is, and each zero leaves bs at 0 so the next child replaces it. Example:
        ''' capacities 0, 8, 6 give 6*3 = 18.
        ''' </summary>
        Friend Overloads Overrides Function Capacity() As Long
            Dim bs As Long ' block size
            bs = 0
            For i As Integer = 0 To Me.Children.Count - 1
                If bs = 0 Then
                    bs = Me.Children(i).Capacity
                Else
                    If Me.Children(i).Capacity > 0 Then
                        bs = Math.Min(bs, Me.Children(i).Capacity)
                    End If
                End If
            Next
            Return bs * Me.Children.Count
        End Function

        Friend Overloads Overrides Sub WriteXml(ByVal xw As Xml.XmlTextWriter)
            xw.WriteStartElement(ResourceStringReader.GetResourceString(-2003448452))
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003448464))
            xw.WriteValue(Me.unit)
            xw.WriteEndAttribute()
            MyBase.WriteXml(xw)
            xw.WriteEndElement()
        End Sub

        Friend Overloads Overrides Function Summary() As String
            Return ResourceStringReader.GetResourceString(-2003448480) & CStr(Me.Children.Count) & _
                   ResourceStringReader.GetResourceString(-2003448495) & CStr(Me.unit)
        End Function
    End Class

    Friend Enum PivotSide As Integer
        Ptop = 0
        Pbottom = 1
    End Enum

    ''' <summary>
    ''' Like CyclicNode, but each row reserves two columns, colX and colY from ComputeSlot, so
    ''' capacity counts Children.Count-2 data columns. A failed read is rebuilt from all children
    ''' except the target and one of the two reserved columns, unless failRead is set, in which case
    ''' it just fails.
    ''' </summary>
    Friend NotInheritable Class PairedNode
        Inherits PatternNode

        Private promiseDist As PivotSide = PivotSide.Ptop
        ''' <summary>
        ''' failRead switches ComputeSlot to its deterministic layout and turns off rebuilding in
        ''' TryGetBlock.
        ''' </summary>
        Private failRead As Boolean
        Friend Sub New(ByVal cnt As Long, _
                       ByVal b1 As Long, ByVal c1 As Long, ByVal type1 As SyncMode, _
                       ByVal promiseDist1 As PivotSide, _
                       ByVal rg_cnt As Long, ByVal ig_cnt As Long, _
                       ByVal failRead1 As Boolean)
            If cnt <= 0 Then
                cnt = 1
            End If
            Me.Cycle = cnt
            Me.Shift = c1
            Me.Origin = b1
            Me.promiseDist = promiseDist1
            Me.Stride = rg_cnt
            Me.Skew = ig_cnt
            Trace.Assert(Me.Origin >= 0)
            Trace.Assert(Me.Shift >= 0)
            Me.Mode = type1
            Me.failRead = failRead1
            ' The deterministic branch of ComputeSlot does not use Stride or Skew; these
            ' assertions require them to stay at 1 in that mode.
            If Me.failRead Then
                Trace.Assert(Me.GetStride = 1)
                Trace.Assert(Me.GetSkew = 1)
            End If
        End Sub


        Friend Overloads Overrides Function Summary() As String
            Return String.Format(ResourceStringReader.GetResourceString(-2003438807), _
                                  Me.Mode.ToString, Me.Children.Count, _
                                  Me.Cycle, Me.Origin, _
                                  Me.Shift, Me.Stride, Me.Skew, _
                                  Me.promiseDist.ToString, Me.failRead)
        End Function


        Friend Function GetSide() As PivotSide
            Return Me.promiseDist
        End Function

        ''' <summary>
        ''' Example: five children whose smallest positive capacity is 10 give 10*3 = 30 blocks.
        ''' With two children the result is 0, and with one or none it is 0 as well.
        ''' </summary>
        Friend Overloads Overrides Function Capacity() As Long
            Dim bs As Long ' block size
            bs = 0
            If Me.Children.Count <= 1 Then
                Return 0
            End If
            For i As Integer = 0 To Me.Children.Count - 1
                bs = Math.Max(bs, Me.Children(i).Capacity)
            Next
            ' bs is now the size of the fattest child
            For i As Integer = 0 To Me.Children.Count - 1
                If Me.Children(i).Capacity <= 0 Then
                    Continue For
                End If
                bs = Math.Min(bs, Me.Children(i).Capacity)
            Next
            ' bs is now the size of the thinnest non-zero child (all
            ' children will be padded with zeroes up to the size of the
            ' fattest child)
            Return bs * (Me.Children.Count - 2)
        End Function

        ''' <summary>
        ''' Finds the data column by stepping over the reserved columns of the row, then reads the
        ''' child at the row's offset. A positive Capacity needs at least three children, so the
        ''' division by children_cnt-2 below never sees zero.
        ''' </summary>
        Friend Overloads Overrides Function TryGetBlock(ByVal block_i As Long, ByRef result As Buffers.DataBuffer) As Boolean
            result = Buffers.SharedBuffer
            If block_i < 0 Then
                Return False
            End If
            If block_i >= Me.Capacity Then
                Return False
            End If
            Dim children_cnt As Long
            children_cnt = Me.Children.Count
            If children_cnt <= 1 Then
                Return False
            End If
            Dim block_div As Long = block_i \ Me.GetCycle
            Dim block_mod As Long = block_i Mod Me.GetCycle
            ' Each row holds children_cnt-2 runs of Cycle blocks. Example: 5 children, Cycle 1,
            ' block 8: row 8\3 = 2 and data index 8 Mod 3 = 2.
            Dim row As Long = block_div \ (children_cnt - 2)
            Dim real_col As Long = 0
            Dim coly As Long = 0 ' col at position ``y''
            Dim colx As Long = 0 ' col at position ``x''
            ' col is ComputeSlot's lastBi, used below to find the column that the rebuild leaves
            ' out. colx and coly are the columns that hold no data in this row.
            Dim col As Long = SchemeLoader.ComputeSlot(children_cnt, row, Me.GetOrigin, Me.GetShift, Me.GetStride, Me.GetSkew, Me.failRead, colx, coly)

            Select Case Me.Mode
                Case SyncMode.Async

                    '// each row in the matrix has size (length-2)
                    '// to find the real index #, must skip 2 columns: x and y
                    '// when I computed the generic index #, I also put one in a rest-column and one in an allcolumn
                    '// to launch a sub-group reconstruction I cannot consume those, just the original ones
                    '// therefore at this point I have to count 2 less columns

                    real_col = 0

                    ' x counts data columns passed. Example: 5 children, colx 2, coly 3, data
                    ' index 2: columns 0 and 1 count as 0 and 1, columns 2 and 3 are stepped over,
                    ' and the walk stops at column 4. When colx equals coly only one column is
                    ' stepped over.
                    Dim x As Long = 0

                    While True

                        If real_col = coly Or real_col = colx Then '// skip x or y columns
                            real_col = real_col + 1
                            Continue While
                        End If

                        If x = (block_div Mod (children_cnt - 2)) Then
                            Exit While
                        End If

                        real_col = real_col + 1
                        x = x + 1
                    End While
                Case SyncMode.Sync
                    ' Sync counts data columns starting just after coly and wrapping, and does not
                    ' step over colx.
                    real_col = (coly + 1 + block_div Mod (children_cnt - 2)) Mod children_cnt
                Case Else
                    Throw New System.Exception(ResourceStringReader.GetResourceString(-2003438660))
            End Select

            Trace.Assert(real_col >= 0)
            Trace.Assert(real_col < children_cnt)
            ' convert block_i to a ``generic'' block_i, ignoring
            ' the {RP, DG, IG} values and treating it as if everything
            ' were just {1, 1, 0}
            Dim src_block_i As Long
            ' As in CyclicNode, every child uses the same offset for a given row, whatever the
            ' column.
            src_block_i = row * Me.GetCycle + block_mod
            ' return obtained result
            If Me.Children(CInt(real_col)).TryGetBlock(src_block_i, result) Then
                Return True
            End If
            ' Hook: fail here if ``fail-read'' mode detected
            If Me.failRead Then
                Return False
            End If
            ' Try with all children except the target column and the
            ' other parity column
            Dim results(Me.Children.Count - 1) As Buffers.DataBuffer
            For i As Integer = LBound(results) To UBound(results)
                results(i) = Buffers.SharedBuffer
            Next
            Dim oth_col As Long
            ' Ptop leaves out the column one Shift step before col, wrapping through
            ' +children_cnt. Pbottom leaves out col itself. Example: 5 children, col 0, Shift 1,
            ' Ptop gives (0-1+5) Mod 5 = 4.
            If Me.promiseDist = PivotSide.Ptop Then
                oth_col = (col - Me.GetShift + children_cnt) Mod children_cnt
            Else
                oth_col = col
            End If
            For i As Integer = 0 To Me.Children.Count - 1
                ' Besides the target, only the chosen reserved column is skipped; every other
                ' child, including the remaining reserved column, must read successfully.
                If i = real_col Then Continue For
                If i = oth_col Then Continue For
                ' try to recover a block from child ``i'' at offset
                ' ``src_block_i''.  Failure is still possible (e.g.
                ' if a child is smaller in size than its expected size,
                ' for which real_col is the largest index)
                If Me.Children(i).TryGetBlock(src_block_i, results(i)) = False Then
                    Return False
                End If
            Next
            ' XOR all the blocks together
            result = New Buffers.DataBuffer
            ' As in CyclicNode, bytes 0 to 511 of each buffer are XORed into a new DataBuffer.
            For i As Integer = 0 To Me.Children.Count - 1
                For which As Integer = 0 To 512 - 1
                    result.Bytes(which) = CByte(result.Bytes(which) Xor results(i).Bytes(which))
                Next which
            Next i
            Return True
        End Function

        Friend Overloads Overrides Sub WriteXml(ByVal xw As Xml.XmlTextWriter)
            xw.WriteStartElement(ResourceStringReader.GetResourceString(-2003438694))
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003448464))
            xw.WriteValue(Me.Cycle)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438978))
            Select Case Me.Mode
                Case SyncMode.Sync
                    xw.WriteValue(ResourceStringReader.GetResourceString(-2003438727))
                Case SyncMode.Async
                    xw.WriteValue(ResourceStringReader.GetResourceString(-2003438734))
                Case Else
                    Trace.Assert(False)
            End Select
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438746))
            xw.WriteValue(Me.Origin)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438763))
            xw.WriteValue(Me.Shift)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438774))
            xw.WriteValue(Me.Stride)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438786))
            xw.WriteValue(Me.Skew)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438706))
            ' The side is written as the PivotSide enum name, not as a value string.
            xw.WriteValue(Me.GetSide.ToString())
            xw.WriteEndAttribute()
            ' The fail-read attribute is written only when set; leaving it out means False.
            If Me.failRead Then
                xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003438719))
                xw.WriteValue(ResourceStringReader.GetResourceString(-2003439498))
                xw.WriteEndAttribute()
            End If
            MyBase.WriteXml(xw)
            xw.WriteEndElement()
        End Sub
        Friend Overloads Overrides Function Signature() As String
            Dim result As String
            result = ResourceStringReader.GetResourceString(-2003438694)
            result += Me.Cycle.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.Shift.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.Origin.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.Stride.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.Skew.ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += Me.Mode.ToString & ResourceStringReader.GetResourceString(-2003448658)
            ' Adds the pivot side after the fields shared with CyclicNode; failRead is not part of
            ' the signature.
            result += Me.GetSide().ToString & ResourceStringReader.GetResourceString(-2003448658)
            result += MyBase.Signature
            Return result
        End Function
    End Class

#End Region

#Region " ECC interleaving and promises"

    ''' <summary>
    ''' Concatenates its children end to end: child 0 holds the first blocks, then child 1, and so
    ''' on.
    ''' </summary>
    Friend NotInheritable Class SequenceNode
        Inherits SchemeNode

        Friend Overloads Overrides Function Capacity() As Long
            Dim bs As Long
            bs = 0
            For i As Integer = 0 To Me.Children.Count - 1
                bs += Me.Children(i).Capacity
            Next
            Return bs
        End Function

        ''' <summary>
        ''' Subtracts each child's capacity until the index fits. Example: capacities 10, 0 and 5
        ''' with block 12: 12 is past child 0, leaving 2; child 1 holds nothing; child 2 gets block
        ''' 2. Indexes past the total return False.
        ''' </summary>
        Friend Overloads Overrides Function TryGetBlock(ByVal block_i As Long, _
                                               ByRef result As Buffers.DataBuffer) As Boolean
            result = Buffers.SharedBuffer
            If block_i < 0 Then
                Return False
            End If
            For i As Integer = 0 To Me.Children.Count - 1
                If block_i < Me.Children(i).Capacity Then
                    Return Me.Children(i).TryGetBlock(block_i, result)
                End If
                block_i -= Me.Children(i).Capacity
            Next
            Return False
        End Function

        ''' <summary>
        ''' There is no WriteXml override, so the base writes only the children, with no element of
        ''' this node's own.
        ''' </summary>
        Friend Overloads Overrides Function Signature() As String
            Return ResourceStringReader.GetResourceString(-2003439601) & MyBase.Signature
        End Function
        Friend Overloads Overrides Function Summary() As String
            Return ResourceStringReader.GetResourceString(-2003439616) & CStr(Me.Children.Count) & _
                   ResourceStringReader.GetResourceString(-2003439369)
        End Function


    End Class

    ''' <summary>
    ''' Stands for a slot with no blocks: every read fails and capacity is 0. Signature is not
    ''' overridden, and with no children the base returns an empty string, which makes the base
    ''' Signature of any parent empty too.
    ''' </summary>
    Friend NotInheritable Class EmptyNode
        Inherits SchemeNode

        Friend Overloads Overrides Function Capacity() As Long
            Return 0
        End Function

        Friend Overloads Overrides Function TryGetBlock(ByVal block_i As Long, _
                                               ByRef result As Buffers.DataBuffer) As Boolean
            result = Buffers.SharedBuffer
            Return False
        End Function

        Friend Overloads Overrides Sub WriteXml(ByVal xw As Xml.XmlTextWriter)
            xw.WriteStartElement(ResourceStringReader.GetResourceString(-2003448693))
            xw.WriteEndElement()
        End Sub
        Friend Overloads Overrides Function Summary() As String
            Return ResourceStringReader.GetResourceString(-2003448693)
        End Function
    End Class

    ''' <summary>
    ''' Base of the layout tree. TryGetBlock reads one block by index and returns False when the
    ''' block is out of range or cannot be read or rebuilt; result is set in either case. Capacity
    ''' is the number of addressable blocks.
    ''' </summary>
    Friend MustInherit Class SchemeNode

        ''' <summary>
        ''' Children is a shared, mutable list; its order is what every subclass uses to map block
        ''' indexes, so reordering it changes which child a block is read from.
        ''' </summary>
        Friend Children As Generic.List(Of SchemeNode)
        Friend MustOverride Function TryGetBlock(ByVal block_i As Long, ByRef result As Buffers.DataBuffer) As Boolean
        Friend MustOverride Function Capacity() As Long
        Friend MustOverride Function Summary() As String

        Friend Sub New()
            Me.Children = New Generic.List(Of SchemeNode)
        End Sub

        Friend Sub AddChild(ByVal child As SchemeNode)
            Me.Children.Add(child)
        End Sub

        ''' <summary>
        ''' Recurses through every subtree; LeafNode overrides this to add itself, so only leaves
        ''' end up in the list, in depth-first order.
        ''' </summary>
        Protected Overridable Sub CollectLeaves(ByVal list As Generic.List(Of LeafNode))
            For i As Integer = 0 To Me.Children.Count - 1
                Me.Children(i).CollectLeaves(list)
            Next
        End Sub

        ''' <summary>
        ''' The list is cleared first, so it holds only this tree's leaves afterwards.
        ''' </summary>
        Friend Sub GatherLeaves(ByVal list As Generic.List(Of LeafNode))
            list.Clear()
            Me.CollectLeaves(list)
        End Sub

        ''' <summary>
        ''' Joins a separator and each child's signature, so the result starts with the separator
        ''' whenever there are children. If any child signature is empty, the whole result is empty;
        ''' with no children it is empty as well. Each child's signature is computed twice.
        ''' </summary>
        Friend Overridable Function Signature() As String
            Dim str As String
            str = String.Empty
            For Each child As SchemeNode In Me.Children
                If child.Signature = String.Empty Then
                    Return String.Empty
                End If
                str = str & ResourceStringReader.GetResourceString(-2003448658) & child.Signature
            Next
            Return str
        End Function
        ''' <summary>
        ''' Writes only the children; subclasses open their own element, call this, then close it so
        ''' that children are nested inside.
        ''' </summary>
        Friend Overridable Sub WriteXml(ByVal xw As Xml.XmlTextWriter)
            For i As Integer = 0 To Me.Children.Count - 1
                Me.Children(i).WriteXml(xw)
            Next
        End Sub


    End Class

    ''' <summary>
    ''' Reads a window of size sectors starting at offset on one disk source. Block i of the leaf is
    ''' sector offset+i of the source.
    ''' </summary>
    Friend NotInheritable Class LeafNode
        Inherits SchemeNode

        Private offset As Long
        Private size As Long

        Friend _source As DiskAccess.DiskBase = Nothing


        Friend Sub New(ByVal offset1 As Long, ByVal size1 As Long, ByVal file1 As DiskAccess.DiskBase)
            Me.offset = offset1
            Me.size = size1
            ' A zero or negative size fails this assertion, which is why the loader replaces a
            ' zero size with the source's sector count.
            Trace.Assert(Me.size > 0)
            Me._source = file1

        End Sub

        Friend Overloads Overrides Function Capacity() As Long
            Return Me.size
        End Function

        Friend Overloads Overrides Function TryGetBlock(ByVal block_i As Long, ByRef result As Buffers.DataBuffer) As Boolean
            result = Buffers.SharedBuffer
            If block_i < 0 Then
                Return False
            End If
            If block_i >= Me.Capacity Then
                Return False
            End If
            If Me._source Is Nothing Then
                Return False
            End If
            ' The range checks above keep reads within offset..offset+size-1; whether those
            ' sectors exist on the source is left to TryGetSector.
            Return Me._source.TryGetSector(block_i + Me.offset, result)
        End Function

        Friend Function GetOffset() As Long
            Return Me.offset
        End Function

        ''' <summary>
        ''' A leaf without a source is described by offset and size alone. A source with an empty
        ''' name gives an empty signature, which then empties the base Signature of every ancestor
        ''' that does not override Signature.
        ''' </summary>
        Friend Overloads Overrides Function Signature() As String
            If Me._source Is Nothing Then
                Return ResourceStringReader.GetResourceString(-2003439506) & Me.offset.ToString & _
                        ResourceStringReader.GetResourceString(-2003449089) & Me.size.ToString
            End If
            If Me._source.GetName = String.Empty Then
                Return String.Empty
            End If
            Return Me._source.GetName() & _
              ResourceStringReader.GetResourceString(-2003449089) & Me.offset.ToString & _
              ResourceStringReader.GetResourceString(-2003449089) & Me.size.ToString
        End Function

        ''' <summary>
        ''' Two leaves match when offset and size are equal and they refer to the same source: the
        ''' same object, equal non-empty names, or, when both names are empty, equal device paths.
        ''' Two leaves without a source also match.
        ''' </summary>
        Friend Overloads Function SameAs(ByVal c1 As LeafNode) As Boolean

            If c1.offset <> Me.offset Then
                Return False
            End If
            If c1.size <> Me.size Then
                Return False
            End If

            If c1._source Is Nothing Then
                Return Me._source Is Nothing
            End If
            If Me._source Is Nothing Then
                Return c1._source Is Nothing
            End If

            ' not comparing file handles, it's more important to
            ' compare files rather than instantiations of files
            If c1._source.Equals(Me._source) Then
                Return True
            End If

            ' Different names mean different sources; equal non-empty names are taken as the same
            ' source without further checks.
            If Me._source.GetName <> c1._source.GetName Then
                Return False
            End If
            If Me._source.GetName <> String.Empty Then
                Return True
            End If

            Try
                ' CType throws for a source that is not a PhysicalDisk, and the Catch turns that
                ' into False, so unnamed sources of other kinds never match.
                Return CType(Me._source, SmartNative.PhysicalDisk).GetDevicePath = _
                       CType(c1._source, SmartNative.PhysicalDisk).GetDevicePath
            Catch
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Adds itself and does not recurse, so any children attached to a leaf are never gathered.
        ''' </summary>
        Protected Overloads Overrides Sub CollectLeaves(ByVal list As Generic.List(Of LeafNode))
            list.Add(Me)
        End Sub


        Friend Overloads Overrides Function Summary() As String
            Return ResourceStringReader.GetResourceString(-2003439592)
        End Function

        ''' <summary>
        ''' Requires _source to be set, since its path and info are read without a check. id, offset
        ''' and size use the attribute ids the loader reads, and the stored size is written even
        ''' when it came from GetSectorCount. The description attribute is not read by loadNode.
        ''' </summary>
        Friend Overloads Overrides Sub WriteXml(ByVal xw As Xml.XmlTextWriter)
            xw.WriteStartElement(ResourceStringReader.GetResourceString(-2003439527))
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003439534))
            xw.WriteValue(Me._source.GetFilePath())
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003439545))
            xw.WriteValue(Me.offset)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003439558))
            xw.WriteValue(Me.size)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003439579))
            xw.WriteValue(Me._source.GetInfo().Description)
            xw.WriteEndAttribute()
            xw.WriteEndElement()

        End Sub

    End Class

    ''' <summary>
    ''' Holds interchangeable children and reads from whichever one works, remembering the last
    ''' successful child for the next read.
    ''' </summary>
    Friend NotInheritable Class SwitchNode
        Inherits SchemeNode

        ''' <summary>
        ''' i is shared state across calls: the index of the child that last read successfully.
        ''' TryGetBlock changes it, so concurrent reads affect each other's order of attempts.
        ''' </summary>
        Private i As Integer = 0

        ''' <summary>
        ''' Capacity is the largest child's; a child smaller than that simply fails reads past its
        ''' end, and another child is tried.
        ''' </summary>
        Friend Overloads Overrides Function Capacity() As Long
            Dim bs As Long
            bs = 0
            For i As Integer = 0 To Me.Children.Count - 1
                bs = Math.Max(bs, Me.Children(i).Capacity)
            Next
            Return bs
        End Function

        Friend Overloads Overrides Function TryGetBlock(ByVal block_i As Long, _
                                               ByRef result As Buffers.DataBuffer) As Boolean
            result = Buffers.SharedBuffer
            If block_i < 0 Then
                Return False
            End If
            If block_i >= Me.Capacity Then
                Return False
            End If
            If Me.Children.Count = 0 Then
                Return False
            End If
            ' The remembered child is tried first. Example: children A, B, C with i = 0: A fails,
            ' B succeeds, i becomes 1, and the next read tries B first.
            If Me.i < Me.Children.Count Then
                If Me.Children(Me.i).TryGetBlock(block_i, result) Then
                    Return True
                End If
            End If
            ' The loop variable shadows the field, so Me.i is used for the field. The remaining
            ' children are tried in list order.
            For i As Integer = 0 To Me.Children.Count - 1
                If i = Me.i Then
                    Continue For
                End If
                If Me.Children(i).TryGetBlock(block_i, result) Then
                    Me.i = i
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' There is no WriteXml override, so only the children are written, without an element of
        ''' this node's own.
        ''' </summary>
        Friend Overloads Overrides Function Signature() As String
            Return ResourceStringReader.GetResourceString(-2003448671) & MyBase.Signature
        End Function
        Friend Overloads Overrides Function Summary() As String
            Return ResourceStringReader.GetResourceString(-2003448684)
        End Function

    End Class

    ''' <summary>
    ''' Groups consecutive children into sets of rowCount interchangeable copies and stripes runs of
    ''' blockSize blocks across the sets. Within each set it remembers which copy last worked.
    ''' </summary>
    Friend NotInheritable Class GridNode
        Inherits SchemeNode

        Private blockSize As Long = 1
        Private rowCount As Long = 1
        Private columnCount As Long = 1
        Private baseIndex As Long = 0
        ''' <summary>
        ''' ix maps a set index to the copy inside that set that last read successfully; entries are
        ''' created on first use.
        ''' </summary>
        Private ix As New Generic.Dictionary(Of Integer, Integer)

        ''' <summary>
        ''' cnt is the run length (clamped to at least 1) and dp the number of copies per set; dp is
        ''' not clamped, and a zero dp would make the divisions in TryGetBlock and Capacity fail.
        ''' The assertions allow only columnCount 1 and baseIndex 0.
        ''' </summary>
        Friend Sub New(ByVal cnt As Long, ByVal dp As Long, ByVal s1p As Long, ByVal s2p As Long)
            If cnt <= 0 Then
                cnt = 1
            End If

            Trace.Assert(s1p = 1)
            Trace.Assert(s2p = 0)

            Me.columnCount = s1p
            Me.baseIndex = s2p
            Me.rowCount = dp
            Me.blockSize = cnt
        End Sub

        Friend Function GetBlockSize() As Long
            Return Me.blockSize
        End Function
        Friend Function GetRowCount() As Long
            Return Me.rowCount
        End Function
        Friend Function GetColumnCount() As Long
            Return Me.columnCount
        End Function
        Friend Function GetBaseIndex() As Long
            Return Me.baseIndex
        End Function

        Friend Overloads Overrides Function TryGetBlock(ByVal block_i As Long, ByRef result As Buffers.DataBuffer) As Boolean
            Dim child_cnt As Long
            result = Buffers.SharedBuffer
            If Me.Children.Count = 0 Then
                Return False
            End If
            ' The child count must be a multiple of rowCount; child_cnt is then the number of
            ' sets, not the number of children.
            Trace.Assert((Me.Children.Count Mod Me.GetRowCount) = 0)
            child_cnt = Me.Children.Count \ Me.GetRowCount
            If block_i < 0 Then
                Return False
            End If
            If block_i >= Me.Capacity Then
                Return False
            End If
            ' Example: 6 children, rowCount 2 (3 sets), blockSize 4, block 13: block_div 3, row 1,
            ' offset 1*4+1 = 5, set 0, so copies at children 0 and 1 are tried.
            Dim block_div As Long = block_i \ Me.GetBlockSize
            Dim row As Long = block_div \ child_cnt
            Dim real_block_i As Long = row * Me.GetBlockSize + (block_i Mod Me.GetBlockSize)
            Dim real_col As Long = block_div Mod child_cnt
            Dim child_start As Long = real_col * Me.GetRowCount
            ' A set that has never been read starts with its first copy.
            If Me.ix.ContainsKey(CInt(real_col)) = False Then
                Me.ix(CInt(real_col)) = 0
            End If
            '// try first child
            If Me.Children(CInt(child_start + Me.ix(CInt(real_col)))).TryGetBlock(real_block_i, result) Then
                Return True
            End If
            '// try all other children
            For i As Integer = 0 To CInt(Me.GetRowCount - 1)
                If Me.ix(CInt(real_col)) = i Then
                    Continue For
                End If
                If Me.Children(CInt(child_start + i)).TryGetBlock(real_block_i, result) Then
                    Me.ix(CInt(real_col)) = i
                    Return True
                End If
            Next
            Return False
        End Function

        Friend Overloads Overrides Function Signature() As String
            Return ResourceStringReader.GetResourceString(-2003448517) & Me.GetBlockSize.ToString & ResourceStringReader.GetResourceString(-2003448658) & _
                    CStr(Me.GetRowCount) & ResourceStringReader.GetResourceString(-2003448658) & _
                    CStr(Me.GetColumnCount) & ResourceStringReader.GetResourceString(-2003448658) & _
                    CStr(Me.GetBaseIndex) & ResourceStringReader.GetResourceString(-2003448658) & MyBase.Signature
        End Function
        ''' <summary>
        ''' Uses the smallest positive capacity like RepeatNode, then counts one copy per set.
        ''' Example: 6 children of at least 10 blocks with rowCount 2 give 60\2\1 = 30, which is 3
        ''' sets of 10.
        ''' </summary>
        Friend Overloads Overrides Function Capacity() As Long
            Dim bs As Long ' block size
            bs = 0
            For i As Integer = 0 To Me.Children.Count - 1
                If bs = 0 Then
                    bs = Me.Children(i).Capacity
                Else
                    If Me.Children(i).Capacity > 0 Then
                        bs = Math.Min(bs, Me.Children(i).Capacity)
                    End If
                End If
            Next
            Return (bs * Me.Children.Count) \ Me.GetRowCount \ Me.GetColumnCount
        End Function


        ''' <summary>
        ''' Writes blockSize, rowCount, columnCount and baseIndex as attributes, then the children
        ''' inside the element.
        ''' </summary>
        Friend Overloads Overrides Sub WriteXml(ByVal xw As Xml.XmlTextWriter)
            xw.WriteStartElement(ResourceStringReader.GetResourceString(-2003448517))

            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003448464))
            xw.WriteValue(Me.blockSize)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003448530))
            xw.WriteValue(Me.GetRowCount)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003448551))
            xw.WriteValue(Me.GetColumnCount)
            xw.WriteEndAttribute()
            xw.WriteStartAttribute(ResourceStringReader.GetResourceString(-2003448567))
            xw.WriteValue(Me.GetBaseIndex)
            xw.WriteEndAttribute()

            MyBase.WriteXml(xw)

            xw.WriteEndElement()
        End Sub

        Friend Overloads Overrides Function Summary() As String
            Return String.Format(ResourceStringReader.GetResourceString(-2003448327), _
                                  Me.Children.Count, _
                                  Me.blockSize, _
                                  Me.GetRowCount, _
                                  Me.GetColumnCount, _
                                  Me.GetBaseIndex)
        End Function

    End Class

#End Region

End Module
