' Builds a complex bus impedance matrix one branch at a time and keeps a list of every branch
' added. A branch that brings in a new node grows the matrix by one row and one column through
' AddTreeBranch. A branch between two nodes already present updates every entry without growing
' the matrix, through AddLinkBranch. CreateMatrix and the list constructor turn node-indexed
' branches into these calls: they place nodes in the order branches reach them, hold back branches
' with no placed end, and finally reorder the node list to match the matrix rows. RemoveBranchLink
' undoes a link by adding its negated impedance.
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra.Complex32


Public Class ImpedanceMatrix
    ''' <summary>
    ''' Row and column i belong to node i + 1; the reference, node 0, has no row.
    ''' </summary>
    Public Property Matrix As DenseMatrix
    Public ReadOnly Property NodeCount As Integer
        Get
            ' Zero until the first tree branch creates a 1x1 matrix.
            Return If(Matrix Is Nothing, 0, Matrix.RowCount)
        End Get
    End Property
    ''' <summary>
    ''' Each entry is (impedance, K, (startNode, endNode)) as it was applied, with startNode below
    ''' endNode for tree branches.
    ''' </summary>
    Public ReadOnly Property Branchs As List(Of Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)))
    Public ReadOnly Property Nodes As List(Of Node)
    ''' <summary>
    ''' Placed nodes in the order they were placed; Place derives matrix positions from this order.
    ''' </summary>
    Private Property nodes_aux As New List(Of Node)
    ''' <summary>
    ''' Branches whose two ends were not yet placed when they came.
    ''' </summary>
    Private Property pending As New List(Of Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)))
    Public ReadOnly Property BranchCount As Integer
        Get
            Return Branchs.Count
        End Get
    End Property

    ''' <summary>
    ''' The diagonal entries Z(i,i) of the matrix, one per node.
    ''' </summary>
    Public ReadOnly Property U_RSD_PF As Vector
        Get
            Return Matrix.Diagonal
        End Get
    End Property

    ''' <summary>
    ''' A single branch from the reference to node 1 with K = 1, giving the 1x1 matrix [impedance].
    ''' </summary>
    Public Sub New(impedance As Complex32)
        MyClass.New()
        Call AddTreeBranch(impedance, 0, 1)
    End Sub

    Public Sub New()
        _Branchs = New List(Of Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)))()
    End Sub

    ''' <summary>
    ''' Branch ends are indices into Nodes, so the list is reordered only after every branch has
    ''' been read.
    ''' </summary>
    Public Sub New(branchs As List(Of Tuple(Of Complex32, Single, Tuple(Of Integer, Integer))), Nodes As List(Of Node))
        Me.New()
        _Nodes = Nodes
        If branchs IsNot Nothing Then
            For Each branch In branchs
                Call AddBranchToImpedanceMatrix(branch)
            Next
            Call OrderNodes()
        End If
    End Sub

    ''' <summary>
    ''' Returns Matrix unchanged, possibly Nothing, when either list is Nothing.
    ''' </summary>
    Public Function CreateMatrix(branchs As List(Of Branch), nodes As List(Of Node), secuence As SecuenceTypes) As DenseMatrix
        If branchs IsNot Nothing And nodes IsNot Nothing Then
            _Nodes = nodes
            Dim branchs_aux As New List(Of Tuple(Of Integer, Integer, Tuple(Of Complex32, Single)))
            Dim branch_aux As Tuple(Of Complex32, Single)
            For Each item In branchs
                ' Ends are matched by name, not by structure equality.
                Dim n1 As Integer = nodes.IndexOf(nodes.Find(Function(x) x.name = item.Nodes.Item1.name))
                Dim n2 As Integer = nodes.IndexOf(nodes.Find(Function(x) x.name = item.Nodes.Item2.name))
                branch_aux = Nothing
                ' The pair is kept in ascending order so that parallel branches share one key.
                If n1 > n2 Then
                    Dim temp As Integer = n1
                    n1 = n2
                    n2 = temp
                End If
                Select Case secuence
                    Case SecuenceTypes.Positive : branch_aux = item.GetBranch_SecPositive
                    Case SecuenceTypes.Negative : branch_aux = item.GetBranch_SecNegative
                    Case SecuenceTypes.Zero : branch_aux = item.GetBranch_SecZero
                End Select
                ' Parallel branches are merged into one, and the first branch's K is kept.
                If branchs_aux.Exists(Function(x) x.Item1 = n1 AndAlso x.Item2 = n2) Then
                    Dim impedance_aux = branchs_aux.Find(Function(x) x.Item1 = n1 AndAlso x.Item2 = n2)
                    Dim lin As Integer = branchs_aux.IndexOf(impedance_aux)
                    If impedance_aux.Item3 Is Nothing OrElse branch_aux Is Nothing Then
                        ' An open branch (Nothing) in parallel leaves the other one as it is.
                        branchs_aux.Item(lin) = Tuple.Create(Of Integer, Integer, Tuple(Of Complex32, Single))(n1, n2, If(branch_aux, impedance_aux.Item3))
                    Else
                        ' Parallel combination, for example 4 and 4 give 4*4/(4+4) = 2.
                        Dim impV As Complex32 = impedance_aux.Item3.Item1 * branch_aux.Item1 / (impedance_aux.Item3.Item1 + branch_aux.Item1)
                        branchs_aux.Item(lin) = Tuple.Create(Of Integer, Integer, Tuple(Of Complex32, Single))(n1, n2, Tuple.Create(Of Complex32, Single)(impV, impedance_aux.Item3.Item2))
                    End If
                Else
                    branchs_aux.Add(Tuple.Create(Of Integer, Integer, Tuple(Of Complex32, Single))(n1, n2, branch_aux))
                End If
            Next
            For Each item In branchs_aux
                ' A pair whose every branch was open adds nothing to the matrix.
                If item.Item3 IsNot Nothing Then
                    Call AddBranchToImpedanceMatrix(Tuple.Create(Of Complex32, Single, Tuple(Of Integer, Integer))(item.Item3.Item1, item.Item3.Item2, Tuple.Create(Of Integer, Integer)(item.Item1, item.Item2)))
                End If
            Next
            Call OrderNodes()
        End If
        Return Matrix
    End Function

    ''' <summary>
    ''' Chooses between a tree branch and a link from which ends are already placed, mapping list
    ''' indices to matrix places.
    ''' </summary>
    Private Sub AddBranchToImpedanceMatrix(branch As Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)))
        Dim node1 As Node = Nodes(branch.Item3.Item1)
        Dim node2 As Node = Nodes(branch.Item3.Item2)

        If ExistsNode(node1) AndAlso ExistsNode(node2) Then
            ' The stored node is replaced by the one from Nodes with the same name.
            nodes_aux(nodes_aux.IndexOf(FindNode(node1))) = node1
            nodes_aux(nodes_aux.IndexOf(FindNode(node2))) = node2
            AddLinkBranch(branch.Item1, branch.Item2, Math.Min(Place(node1), Place(node2)), Math.Max(Place(node1), Place(node2)))
        ElseIf (Not ExistsNode(node1) AndAlso ExistsNode(node2)) OrElse (ExistsNode(node1) AndAlso Not ExistsNode(node2)) OrElse (Not node1.Equals(node2) AndAlso (node1.name = Node.GND.name OrElse node2.name = Node.GND.name)) Then
            If ExistsNode(node1) Then
                nodes_aux(nodes_aux.IndexOf(FindNode(node1))) = node1
                nodes_aux.Add(node2)
            ElseIf ExistsNode(node2) Then
                nodes_aux(nodes_aux.IndexOf(FindNode(node2))) = node2
                nodes_aux.Add(node1)
            Else
                nodes_aux.Add(node1)
                nodes_aux.Add(node2)
            End If
            ' Place is taken after adding, so the new node gets the next row, NodeCount + 1.
            AddTreeBranch(branch.Item1, branch.Item2, Place(node1), Place(node2))
            ' A branch held back below may now have a placed end.
            For Each waiting In pending.ToArray()
                ' Remove fails for a branch already handled by a nested call, which keeps it from
                ' being added twice.
                If pending.Remove(waiting) Then AddBranchToImpedanceMatrix(waiting)
            Next
        Else
            ' Neither end is placed yet, so the branch waits until a later one places an end.
            pending.Add(branch)
        End If

    End Sub

    ''' <summary>
    ''' The matrix grows in the order nodes are placed, so a node's row and column (plus one) is
    ''' its place among the placed nodes; the reference, GND, is 0.
    ''' </summary>
    Private Function Place(node As Node) As Integer
        Return If(node.name = Node.GND.name, 0, nodes_aux.FindAll(Function(x) x.name <> Node.GND.name).FindIndex(Function(x) x.name = node.name) + 1)
    End Function

    ''' <summary>
    ''' Puts the node list in the order of the matrix rows, so node n is again at index n - 1; nodes
    ''' never placed go last.
    ''' </summary>
    Private Sub OrderNodes()
        ' Sorting by place puts GND first at 0, then nodes 1, 2 and so on; Nodes holds the
        ' caller's list, so that list is reordered in place.
        Dim ordered = Nodes.OrderBy(Function(x) If(ExistsNode(x), Place(x), Integer.MaxValue)).ToList()
        Nodes.Clear()
        Nodes.AddRange(ordered)
    End Sub

    Private Function ExistsNode(node As Node) As Boolean
        Return nodes_aux.Exists(Function(x) x.name.Equals(node.name))
    End Function

    Private Function FindNode(node As Node) As Node
        Return nodes_aux.Find(Function(x) x.name = node.name)
    End Function

    Public Sub AddTreeBranch(impedance As Complex32, startNode As Integer, endNode As Integer)
        Call AddTreeBranch(impedance, 1, startNode, endNode)
    End Sub

    Public Sub AddTreeBranch(branch As Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)))
        Call AddTreeBranch(branch.Item1, branch.Item2, branch.Item3.Item1, branch.Item3.Item2)
    End Sub

    Public Sub AddLinkBranch(impedance As Complex32, startNode As Integer, endNode As Integer)
        Call AddLinkBranch(impedance, 1, startNode, endNode)
    End Sub

    Public Sub AddLinkBranch(branch As Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)))
        Call AddLinkBranch(branch.Item1, branch.Item2, branch.Item3.Item1, branch.Item3.Item2)
    End Sub

    ''' <summary>
    ''' Adds a node reached through a branch from startNode. Example: from [[2]], a branch 1 to 2
    ''' with impedance 3 and K = 1 gives [[2,2],[2,5]]; the new column copies column 1, and the new
    ''' diagonal is 2 + 3.
    ''' </summary>
    Public Sub AddTreeBranch(impedance As Complex32, K As Single, startNode As Integer, endNode As Integer)
        If startNode > endNode Then
            ' Reversing the direction inverts the ratio.
            K = 1 / K
            Dim temp As Integer = startNode
            startNode = endNode
            endNode = temp
        End If

        ' endNode must be new; the row is appended at index NodeCount, which is endNode - 1 when
        ' endNode = NodeCount + 1.
        If endNode <= NodeCount Then
            Throw New ArgumentException(New String("T"c, NodeCount))
        ElseIf K <= 0 Then
            Throw New ArgumentException("The argument K must be upper than 0")
        End If

        If Matrix IsNot Nothing Then
            ' The new row and column start at zero and are filled below.
            Matrix = Matrix.InsertRow(Matrix.RowCount, New DenseVector(NodeCount))
            Matrix = Matrix.InsertColumn(Matrix.ColumnCount, New DenseVector(NodeCount))
        Else
            Matrix = DenseMatrix.Create(1, 1, Complex32.Zero)
        End If

        ' A branch from the reference only sets the new diagonal entry.
        If startNode = 0 Then
            Call Matrix.At(endNode - 1, endNode - 1, impedance)
        Else
            For i As Integer = 0 To Matrix.RowCount - 1
                If i = Matrix.RowCount - 1 Then
                    ' Last pass: the new diagonal is K² times (Z(start,start) + impedance).
                    Call Matrix.At(endNode - 1, endNode - 1, (K * K) * (Matrix.At(startNode - 1, startNode - 1) + impedance))
                Else
                    Call Matrix.At(i, endNode - 1, K * Matrix.At(startNode - 1, i))
                    Call Matrix.At(endNode - 1, i, Matrix.At(i, endNode - 1))
                End If
            Next
        End If

        Call Branchs.Add(System.Tuple.Create(Of Complex32, Single, System.Tuple(Of Integer, Integer))(impedance, K, Tuple.Create(Of Integer, Integer)(startNode, endNode)))
    End Sub

    ''' <summary>
    ''' Connects two existing nodes without growing the matrix: Z' = Z - ZK·ZKᵀ / impP. Example:
    ''' with [[2,2],[2,5]] and a link 1 to 2 of 3, ZK = (0,-3), impP = 0 + 3 + 3 = 6, so Z'(2,2) = 5
    ''' - 9/6 = 3.5 and the other entries stay.
    ''' </summary>
    Public Sub AddLinkBranch(impedance As Complex32, K As Single, startNode As Integer, endNode As Integer)
        If endNode > Matrix.ColumnCount Then
            Throw New ArgumentException(New String("T"c, Matrix.ColumnCount))
        ElseIf startNode >= Matrix.ColumnCount Then
            Throw New ArgumentException(New String("T"c, Matrix.ColumnCount))
        ElseIf startNode = endNode Then
            Throw New ArgumentException("The arguments startNode and endNode must be different.")
        ElseIf K <= 0 Then
            Throw New ArgumentException("The argument K must be upper than 0.")
        End If

        Dim ZK As DenseMatrix = DenseMatrix.Create(Matrix.RowCount, 1, Complex32.Zero)

        For i As Integer = 0 To Matrix.RowCount - 1
            ' The reference, node 0, has no column: its entries are zero.
            Call ZK.At(i, 0, (K * If(startNode = 0, Complex32.Zero, Matrix.At(i, startNode - 1))) - Matrix.At(i, endNode - 1))
        Next

        ' Loop impedance of the new branch seen from its own column, plus K² times its impedance.
        Dim impP As Complex32 = K * If(startNode = 0, Complex32.Zero, ZK.At(startNode - 1, 0)) - ZK.At(endNode - 1, 0) + K * K * impedance

        Dim X As DenseMatrix = Matrix.Build.SameAs(Matrix)

        For i As Integer = 0 To Matrix.RowCount - 1
            For j As Integer = 0 To Matrix.RowCount - 1
                ' Reads Matrix(j,i), which equals Matrix(i,j) for the symmetric matrix these
                ' updates build.
                Call X.At(i, j, Matrix.At(j, i) - ((ZK.At(i, 0) * ZK.At(j, 0)) / impP))
            Next
        Next

        Matrix = X

        Call Branchs.Add(System.Tuple.Create(Of Complex32, Single, System.Tuple(Of Integer, Integer))(impedance, K, Tuple.Create(Of Integer, Integer)(startNode, endNode)))
    End Sub

    ''' <summary>
    ''' Undoes the first recorded branch between the two nodes, taken in either order.
    ''' </summary>
    Public Sub RemoveBranchLink(ByVal startNode As Integer, ByVal endNode As Integer)
        Dim sn As Integer = Math.Min(startNode, endNode)
        Dim en As Integer = Math.Max(startNode, endNode)

        Dim branch As Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)) = Branchs.Find(Function(x) x.Item3.Equals(Tuple.Create(Of Integer, Integer)(sn, en)))
        ' A link of -z in parallel with z cancels it: applying AddLinkBranch with it reverses the
        ' earlier update.
        Dim opp_branch As Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)) = Tuple.Create(Of Complex32, Single, Tuple(Of Integer, Integer))(-branch.Item1, branch.Item2, branch.Item3)

        ' For a branch from the reference, only the diagonal of en is reduced, by impedance times
        ' K.
        If sn = 0 Then
            Matrix.At(en - 1, en - 1, Matrix.At(en - 1, en - 1) - branch.Item1 * branch.Item2)
        Else
            AddLinkBranch(opp_branch)
        End If

        ' Drops both the negated entry that AddLinkBranch just recorded and the original, since
        ' tuples compare by value.
        Branchs.Remove(opp_branch)
        Branchs.Remove(branch)

        ' The last row and column go only when no remaining branch ends at that node.
        If en = NodeCount Then
            branch = Branchs.Find(Function(x) x.Item3.Item2.Equals(en))
            If branch Is Nothing Then
                Matrix = Matrix.RemoveRow(en - 1)
                Matrix = Matrix.RemoveColumn(en - 1)
            End If
        End If
    End Sub

End Class
