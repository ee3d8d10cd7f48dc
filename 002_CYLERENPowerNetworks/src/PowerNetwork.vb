Imports System.Environment
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra.Complex32

Public Class PowerNetwork
    ''' <summary>
    ''' a is the unit phasor at 120°; a² is at 240° and a³ = 1.
    ''' </summary>
    Private aOperator As Complex32 = Complex32.FromPolarCoordinates(1, 2 * Math.PI / 3)
    ''' <summary>
    ''' Fortescue matrix: phase = matA * [I0; I1; I2]. Every sequence vector in this class is
    ''' ordered zero, positive, negative in rows 0 to 2. Since 1 + a + a² = 0, a vector holding only
    ''' a zero-sequence value gives the same value in all three phases.
    ''' </summary>
    Private matA As DenseMatrix = DenseMatrix.OfArray({{1, 1, 1}, {1, aOperator * aOperator, aOperator}, {1, aOperator, aOperator * aOperator}})
    Private matAInverse As DenseMatrix = matA.Inverse()

    Public Property name As String
    ''' <summary>
    ''' Prefault positive-sequence source voltage used by the fault formulas; the negative and zero
    ''' sequences have no source term.
    ''' </summary>
    Public Property E As Complex32 = Complex32.One

    Private _nodes As New List(Of Node)
    Private _branchs As New List(Of Branch)

    Dim _z1 As New ImpedanceMatrix()
    Dim _z2 As New ImpedanceMatrix()
    Dim _z0 As New ImpedanceMatrix()

    Public ReadOnly Property Nodes As List(Of Node)
        Get
            Return _nodes
        End Get
    End Property

    Public ReadOnly Property Z1 As DenseMatrix
        Get
            Return _z1.Matrix
        End Get
    End Property

    Public ReadOnly Property Z2 As DenseMatrix
        Get
            Return _z2.Matrix
        End Get
    End Property

    Public ReadOnly Property Z0 As DenseMatrix
        Get
            Return _z0.Matrix
        End Get
    End Property


    Sub New()
        E = Complex32.One
    End Sub

    Sub New(branchs As List(Of Branch))
        Me.New()
        ' A null list leaves the network with no branches and no nodes.
        If branchs Is Nothing Then Return
        ' Branches are stored in tree order, and the node list is filled as a side effect of the
        ' ordering.
        _branchs = OrderBranchList(branchs)
    End Sub

    ''' <summary>
    ''' Order List of branchs
    ''' </summary>
    ''' <param name="branchs">List of branchs (unordered)</param>
    ''' <returns>List of branchs sorted by tree-build</returns>
    ''' <remarks>There is a problem with branchs connected to groud, like three-phase fault situations and other cases, because this branchs are removed of the list. ONLY work well with simple cases, that means ONLY one fault branch into power network.</remarks>
    Public Function OrderBranchList(branchs As List(Of Branch)) As List(Of Branch)
        ' Depth-first walk from GND. Each pass takes every remaining branch touching lastNode,
        ' then moves on to the far node of the last branch taken. The input list is copied and
        ' left unchanged.
        Dim branchList As New List(Of Branch)
        Dim remainingList As New List(Of Branch)(branchs)

        ' The network's node list is rebuilt here in visiting order, so any matrix built
        ' afterwards uses this order.
        _nodes = New List(Of Node)
        Dim currentBranch = SelectFirstBranch(remainingList)

        branchList.Add(currentBranch)
        remainingList.Remove(currentBranch)

        ' Both ends of the first branch are added, GND first.
        _nodes.Add(currentBranch.Nodes.Item1)
        _nodes.Add(currentBranch.Nodes.Item2)

        Dim lastNode = currentBranch.Nodes.Item2.name

        Dim nextNodes As New List(Of String)
        While remainingList.Count <> 0
            Dim followingNode = ""
            ' Branches are matched by node name, in either direction.
            Dim availableBranchs = remainingList.FindAll(Function(x) x.Nodes.Item1.name = lastNode Or x.Nodes.Item2.name = lastNode)
            Dim branchGND As Branch = Nothing
            For Each branch In availableBranchs
                followingNode = If(branch.Nodes.Item1.name = lastNode, branch.Nodes.Item2.name, branch.Nodes.Item1.name)
                ' currentNode is the far end of the branch, the one named followingNode.
                Dim currentNode = If(branch.Nodes.Item1.name = followingNode, branch.Nodes.Item1, branch.Nodes.Item2)

                ' Skipped when the branch itself starts at GND.
                If branch.Nodes.Item1.name <> "GND" Then
                    ' A GND branch ending at the far node is placed in the list just before the
                    ' branch that reaches that node.
                    If remainingList.Exists(Function(x) x.Nodes.Item1.name = "GND" AndAlso x.Nodes.Item2.name = followingNode) Then
                        branchGND = remainingList.Find(Function(x) x.Nodes.Item1.name = "GND" AndAlso x.Nodes.Item2.name = followingNode) ' Phase branch connected to gnd
                        branchList.Add(branchGND)
                        remainingList.Remove(branchGND)
                    End If
                End If

                branchList.Add(branch)
                remainingList.Remove(branch)

                'Add nodes list
                If _nodes.Exists(Function(x) x.name = currentNode.name) = False Then _nodes.Add(currentNode)

                ' nextNodes is a stack of visited nodes whose branches may not all be taken yet.
                ' GND is never put on it.
                If nextNodes.Exists(Function(x) x = followingNode) = False AndAlso followingNode <> "GND" Then nextNodes.Add(followingNode)

            Next

            ' With no branch touching lastNode, followingNode stays empty, no branch matches it
            ' below, and the walk backtracks.
            lastNode = followingNode

            ' Backtrack: drop nodes with no remaining branches from the stack and resume at the
            ' most recent node still pending.
            Do Until remainingList.Exists(Function(x) x.Nodes.Item1.name = lastNode OrElse x.Nodes.Item2.name = lastNode)
                nextNodes.Remove(lastNode)

                If nextNodes.Count = 0 Then

                    ' The stack is empty but branches remain, so they are not connected to the
                    ' walked part. The next one starts a new walk from its second node, and GND is
                    ' not added to the node list here.
                    If remainingList.Count <> 0 Then
                        currentBranch = remainingList.First
                        branchList.Add(currentBranch)
                        remainingList.Remove(currentBranch)

                        If Not _nodes.Exists(Function(x) x.name = currentBranch.Nodes.Item1.name) AndAlso currentBranch.Nodes.Item1.name <> "GND" Then _nodes.Add(currentBranch.Nodes.Item1)
                        If Not _nodes.Exists(Function(x) x.name = currentBranch.Nodes.Item2.name) AndAlso currentBranch.Nodes.Item2.name <> "GND" Then _nodes.Add(currentBranch.Nodes.Item2)

                        lastNode = currentBranch.Nodes.Item2.name
                    End If

                    Exit Do
                Else
                    lastNode = nextNodes.Last
                End If
            Loop
        End While

        Return branchList
    End Function

    Private Function SelectFirstBranch(branchs As List(Of Branch)) As Branch
        ' The first branch must have GND as its first node. That makes GND the first entry in
        ' Nodes (index 0), which every matrix lookup shifts by one. With no such branch this
        ' returns Nothing, and ordering fails when it reads the branch's nodes.
        Return branchs.Find(Function(x) x.Nodes.Item1.name = "GND")
    End Function

    ''' <summary>
    ''' Get Z1 matrix
    ''' </summary>
    ''' <returns>Impedance matrix of the power network</returns>
    Public Function GetMatrixSecPositive() As ImpedanceMatrix
        If _branchs Is Nothing Then
            Return Nothing
        Else
            _z1.CreateMatrix(_branchs, _nodes, SecuenceTypes.Positive)
            Return _z1
        End If
    End Function

    ''' <summary>
    ''' Get Z2 matrix
    ''' </summary>
    ''' <returns>Impedance matrix of the power network</returns>
    Public Function GetMatrixSecNegative() As ImpedanceMatrix
        If _branchs Is Nothing Then
            Return Nothing
        Else
            _z2.CreateMatrix(_branchs, _nodes, SecuenceTypes.Negative)
            Return _z2
        End If
    End Function

    ''' <summary>
    ''' Get Z0 matrix
    ''' </summary>
    ''' <returns>Impedance matrix of the power network</returns>
    Public Function GetMatrixSecZero() As ImpedanceMatrix
        If _branchs Is Nothing Then
            Return Nothing
        Else
            ' Reordering below rebuilds the node list, so the positive order is kept here and put
            ' back once Z0 is built.
            Dim nodes As List(Of Node) = _nodes
            Dim z0_branchs As List(Of Branch) = New List(Of Branch)(_branchs)

            ' Los transformadores con conexion delta-estrella conectada a tierra ve «deltar» esta (permite las corrientes homopolares, pero producen un cortocircuito)
            ' Un transformador estrella-estrella no permite el paso de denominase "groud-way" (para generar un groud-way a traves de un estrella se conectar el punto neutro a tierra a traves de una impedancia)

            Dim pwrTrafos = From x In _branchs
                    Where (x.Item.PowerItemType = PowerItemTypes.PowerTransformer AndAlso (x.Item.PowerCnnType1 = PowerConnectionTypes.wye_gnd OrElse x.Item.PowerCnnType2 = PowerConnectionTypes.wye_gnd)) AndAlso
                     x.Item.PowerCnnType1 <> x.Item.PowerCnnType2

            ' Ground-way substitution: a wye_gnd/delta transformer is replaced by a branch from
            ' GND to its grounded-wye terminal, keeping the same item and list position. Other
            ' mismatched pairs that include wye_gnd stay as they are.
            Dim i As Integer = 0
            For Each transfo In pwrTrafos
                i = z0_branchs.IndexOf(transfo)

                If transfo.Item.PowerCnnType1 = PowerConnectionTypes.wye_gnd And transfo.Item.PowerCnnType2 = PowerConnectionTypes.delta Then
                    z0_branchs.Remove(transfo) ' Delete branch because the transformer isn't BreakGnd Transformer
                    z0_branchs.Insert(i, New Branch(transfo.Name, Tuple.Create(Node.GND, transfo.Nodes.Item1), transfo.Item)) ' Create the groud-way
                ElseIf transfo.Item.PowerCnnType2 = PowerConnectionTypes.wye_gnd And transfo.Item.PowerCnnType1 = PowerConnectionTypes.delta Then
                    z0_branchs.Remove(transfo) 'Delete branch because the transformer is'nt bgt
                    z0_branchs.Insert(i, New Branch(transfo.Name, Tuple.Create(Node.GND, transfo.Nodes.Item2), transfo.Item)) 'Create the groud-way
                End If
            Next

            ' The zero-sequence tree has its own node order, which stays in _z0.Nodes; Nodes keeps
            ' the order Z1 and Z2 were built in.
            z0_branchs = OrderBranchList(z0_branchs)

            _z0.CreateMatrix(z0_branchs, _nodes, SecuenceTypes.Zero)
            _nodes = nodes

            Return _z0
        End If
    End Function

    Public Sub CreateMatrix()
        If _branchs Is Nothing Then Return

        ' Z0 is built on its own node order (_z0.Nodes); Nodes keeps the order of Z1 and Z2.
        GetMatrixSecPositive()
        GetMatrixSecNegative()
        GetMatrixSecZero()
    End Sub

    ''' <summary>
    ''' AddBranch add new branch into power system and compute the impedance matrix, troght adding to tree or link branchs to matrix
    ''' </summary>
    ''' <param name="branch">Branch to add to power system</param>
    Private Sub AddBranchToImpedanceMatrix(branch As Branch, secuence As SecuenceTypes)
        ' Check node or link branch
        ' if link branch both nodes exists at power system, and never are GND
        ' if tree branch one node exist and the other don't at most, but GND node never be the node not existen, because if not is the first branch


        ' BRANCHS 1-2 (PHASE-PHASE DELTA CONNECTED) DOESN'T EXISTS TWO KIND OF MODELS (pi-model or star-model), ONLY EXIST PI-MODEL HOWEVER THE CONNECT NODE WILL BE DEFINED AS NODE-GND

        Dim node1 As Node = branch.Nodes.Item1
        Dim node2 As Node = branch.Nodes.Item2

        ' Both ends are already known, so this is a link branch that closes a loop. The stored
        ' Node objects are replaced by the branch's own, which now list it in ConectedBranch.
        If ExistsNode(node1) AndAlso ExistsNode(node2) Then
            ' Link Branch
            node1.ConectedBranch.Add(branch)
            node2.ConectedBranch.Add(branch)

            Nodes(Nodes.IndexOf(FindNode(node1))) = node1
            Nodes(Nodes.IndexOf(FindNode(node2))) = node2

            AddLinkBranch(branch, secuence)
        Else
            ' Tree Branch
            ' -> The branch to GND can be cross GND branch tree and the branch to GND can or no can exist and contribuite to Z0, because always are +Z to ZGND ! 
            ' pre: The branchs always aren't from GND to GND and branchs from GND to GND.
            If (ExistsNode(node1) AndAlso Not ExistsNode(node2)) OrElse (Not ExistsNode(node1) AndAlso ExistsNode(node2)) OrElse (Not node1.Equals(node2) AndAlso (node1.name = Node.GND.name OrElse node2.name = Node.GND.name)) Then
                node1.ConectedBranch.Add(branch)
                node2.ConectedBranch.Add(branch)

                ' Usually exactly one end is new. Both ends are added only when neither exists and
                ' one of them is GND.
                If ExistsNode(node1) Then
                    Nodes(Nodes.IndexOf(FindNode(node1))) = node1
                    Nodes.Add(node2)
                ElseIf ExistsNode(node2) Then
                    Nodes(Nodes.IndexOf(FindNode(node2))) = node2
                    Nodes.Add(node1)
                Else
                    Nodes.Add(node1)
                    Nodes.Add(node2)
                End If

                AddTreeBranch(branch, secuence)
            Else
                ' Neither end is known and neither is GND, so the branch cannot be attached to the
                ' network.
                Throw New ArgumentException(String.Format("Error: Node {0} and node {1} don't exist into powernerwork", node1.ToString(), node2.ToString()))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exists the node into the power network --- (select one node by their name, and his onjecte) ---
    ''' </summary>
    ''' <param name="node">Node</param>
    Public Function ExistsNode(node As Node) As Boolean
        ' Nodes are identified by name only; two Node objects with the same name count as one.
        Return Nodes.Exists(Function(x) x.name.Equals(node.name))
    End Function

    ''' <summary>
    ''' Find a existen node to power system
    ''' </summary>
    Public Function FindNode(node As Node) As Node
        Return Nodes.Find(Function(x) x.name = node.name)
    End Function

    ''' <summary>
    ''' Find branch by an existen Item with 
    ''' - PowerItem
    ''' - Nodes
    ''' </summary>
    Public Function FindBranch(branch As Branch) As Branch
        ' Tuple equality compares both nodes with Node's Equals, in order.
        Return _branchs.Find(Function(x) x.Nodes.Equals(branch.Nodes))
    End Function

    ''' <summary>
    ''' Find branch by nodes connected to branch, return nothing if not exist
    ''' </summary>
    ''' <param name="node1">First node connected to branch</param>
    ''' <param name="node2">Second node connected to branch</param>
    Public Function FindBranch(node1 As Node, node2 As Node) As Branch
        ' Direction matters: node1 must be the branch's first node.
        Return _branchs.Find(Function(x) x.Nodes.Item1.name = node1.name And x.Nodes.Item2.name = node2.name)
    End Function

    Public Function ExistsBranch(node1 As Node, node2 As Node) As Boolean
        Return _branchs.Exists(Function(x) x.Nodes.Item1.name = node1.name And x.Nodes.Item2.name = node2.name)
    End Function

    Public Function FindBranch(startNode As Node) As Branch
        ' Returns only the first branch starting at startNode; other branches from the same node
        ' are not reached.
        Return _branchs.Find(Function(x) x.Nodes.Item1.name = startNode.name)
    End Function


#Region "Impedance Matrix Edit"
    ''' <summary>
    ''' Add link-branch to a impedance matrix (Zbus)
    ''' </summary>
    ''' <param name="branch">Tree branch</param>
    Private Sub AddLinkBranch(branch As Branch, secuence As SecuenceTypes)
        ' IndexOf compares Node objects, not names. The branch must hold the same instances kept
        ' in Nodes, or p or q comes out as -1.
        Dim p As Integer = Nodes.IndexOf(branch.Nodes.Item1)
        Dim q As Integer = Nodes.IndexOf(branch.Nodes.Item2)

        Dim tempBranch As Tuple(Of Complex32, Single)

        ' p < q is passed to the matrix whatever the branch direction.
        If p > q Then
            Dim t = p
            p = q
            q = t
        End If

        Select Case secuence
            Case SecuenceTypes.Positive

                tempBranch = branch.GetBranch_SecPositive

                _z1.AddLinkBranch(Tuple.Create(tempBranch.Item1, tempBranch.Item2, Tuple.Create(p, q)))
            Case SecuenceTypes.Negative

                tempBranch = branch.GetBranch_SecNegative

                _z2.AddLinkBranch(Tuple.Create(tempBranch.Item1, tempBranch.Item2, Tuple.Create(p, q)))
            Case SecuenceTypes.Zero
                tempBranch = branch.GetBranch_SecZero

                ' A branch with no zero-sequence impedance leaves Z0 unchanged.
                If tempBranch Is Nothing Then Exit Sub

                _z0.AddLinkBranch(Tuple.Create(tempBranch.Item1, tempBranch.Item2, Tuple.Create(p, q)))
        End Select

    End Sub

    ''' <summary>
    ''' Add tree-branch to a impedance matrix (Zbus)
    ''' </summary>
    ''' <param name="branch">Tree branch</param>
    Private Sub AddTreeBranch(branch As Branch, secuence As SecuenceTypes)
        Dim p = Nodes.IndexOf(branch.Nodes.Item1)
        Dim q = Nodes.IndexOf(branch.Nodes.Item2)

        Dim tempBranch As Tuple(Of Complex32, Single)

        ' After this swap p holds the smaller index.
        If p > q Then
            Dim t = p
            p = q
            q = t
        End If

        Select Case secuence
            Case SecuenceTypes.Positive

                tempBranch = branch.GetBranch_SecPositive

                _z1.AddTreeBranch(Tuple.Create(tempBranch.Item1, tempBranch.Item2, Tuple.Create(p, q)))
            Case SecuenceTypes.Negative

                tempBranch = branch.GetBranch_SecNegative

                _z2.AddTreeBranch(Tuple.Create(tempBranch.Item1, tempBranch.Item2, Tuple.Create(p, q)))
            Case SecuenceTypes.Zero
                tempBranch = branch.GetBranch_SecZero

                If tempBranch Is Nothing Then Exit Sub

                _z0.AddTreeBranch(Tuple.Create(tempBranch.Item1, tempBranch.Item2, Tuple.Create(p, q)))
        End Select

    End Sub

    ''' <summary>
    ''' Return a tuple that contains the secuence branchs of branch inputed (z0, z1, z2) in same order 
    ''' </summary>
    ''' <param name="branch">Branch or link</param>
    Private Function GetSecBranchs(branch As Branch) As Tuple(Of Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)), Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)), Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)))
        Dim branchZ1 As Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)) = Nothing
        Dim branchZ2 As Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)) = Nothing
        Dim branchZ0 As Tuple(Of Complex32, Single, Tuple(Of Integer, Integer)) = Nothing

        ' Indices are found by name, so they are valid even when the branch holds different Node
        ' instances from those in Nodes.
        Dim p As Integer = Nodes.IndexOf(Nodes.Find(Function(x) x.name = branch.Nodes.Item1.name))
        Dim q As Integer = Nodes.IndexOf(Nodes.Find(Function(x) x.name = branch.Nodes.Item2.name))

        Dim tempBranch As Tuple(Of Complex32, Single)

        tempBranch = branch.GetBranch_SecPositive
        branchZ1 = Tuple.Create(tempBranch.Item1, tempBranch.Item2, Tuple.Create(p, q))

        tempBranch = branch.GetBranch_SecNegative
        branchZ2 = Tuple.Create(tempBranch.Item1, tempBranch.Item2, Tuple.Create(p, q))

        tempBranch = branch.GetBranch_SecZero
        ' The zero-sequence entry stays Nothing when the branch has no zero-sequence impedance;
        ' callers check it before dividing.
        If Not tempBranch Is Nothing Then branchZ0 = Tuple.Create(tempBranch.Item1, tempBranch.Item2, Tuple.Create(p, q))

        ' The order is (zero, positive, negative), matching the rows of the sequence vectors.
        Return Tuple.Create(branchZ0, branchZ1, branchZ2)
    End Function

#End Region

#Region "Fault methods"
    ''' <summary>
    ''' I_Sec_FaultTriPhase - Calculate the matrix of secuence currents into power network, at fault three-phase at node 
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents sequence noded</returns>
    Public Function I_Sec_FaultTriPhase(node_name As String, Zf As Complex32) As DenseMatrix
        Return I_Sec_FaultTriPhase(GetNodeIndex(node_name), Zf)
    End Function

    ''' <summary>
    ''' I_Sec_FaultTriPhase - Calculate the matrix of secuence currents into power network, at fault three-phase at node 
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents sequence noded</returns>
    Public Function I_Sec_FaultTriPhase(q As Integer, Zf As Complex32) As DenseMatrix
        ' Node index 0 is GND, because the tree always starts from a branch leaving GND. GND has
        ' no row in the impedance matrices, so node q sits at row and column q - 1.
        Dim z11 As Complex32 = Z1.At(q - 1, q - 1)
        Return DenseMatrix.OfArray(New Complex32(,) {{0}, {E / (z11 + Zf)}, {0}})
    End Function

    ''' <summary>
    ''' I_FaultTriPhase - Calculate the phase currents at power network at fault three-phase
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents phase noded</returns>
    Public Function I_FaultTriPhase(node_name As String, Zf As Complex32) As DenseMatrix
        Return I_FaultTriPhase(GetNodeIndex(node_name), Zf)
    End Function

    ''' <summary>
    ''' I_FaultTriPhase - Calculate the phase currents at power network at fault three-phase
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents phase noded</returns>
    Public Function I_FaultTriPhase(q As Integer, Zf As Complex32) As DenseMatrix
        ' Only the positive-sequence entry is nonzero, so the three phase currents have equal
        ' magnitude: phase b is a²·I1 (240°) and phase c is a·I1 (120°).
        Return matA * I_Sec_FaultTriPhase(q, Zf)
    End Function


    ''' <summary>
    ''' U_Sec_FaultTriPhase - Calculate the voltages sequence at power network at fault three-phase
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault</param>
    ''' <returns>Matrix of voltage sequence noded</returns>
    ''' <remarks>(In no internal nodes are grounded)</remarks>
    Public Function U_Sec_FaultTriPhase(node_name As String, Zf As Complex32) As DenseMatrix
        Return U_Sec_FaultTriPhase(GetNodeIndex(node_name), Zf)
    End Function

    ''' <summary>
    ''' U_Sec_FaultTriPhase - Calculate the voltages sequence at power network at fault three-phase
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault</param>
    ''' <returns>Matrix of voltage sequence noded</returns>
    ''' <remarks>(In no internal nodes are grounded)</remarks>
    Public Function U_Sec_FaultTriPhase(q As Integer, Zf As Complex32) As DenseMatrix
        ' The voltage at the fault is Zf·I, so with Zf = 0 all sequence voltages are zero.
        Return Zf * I_Sec_FaultTriPhase(q, Zf)
    End Function

    ''' <summary>
    ''' U_FaultTriPhase - Calculate the voltages sequence at power network at fault three-phase
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault</param>
    ''' <returns>Matrix of voltage phase noded</returns>
    ''' <remarks>(In no internal nodes are grounded)</remarks>
    Public Function U_FaultTriPhase(node_name As String, Zf As Complex32) As DenseMatrix
        Return U_FaultTriPhase(GetNodeIndex(node_name), Zf)
    End Function

    ''' <summary>
    ''' U_FaultTriPhase - Calculate the voltages sequence at power network at fault three-phase
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault</param>
    ''' <returns>Matrix of voltage phase noded</returns>
    ''' <remarks>(In no internal nodes are grounded)</remarks>
    Public Function U_FaultTriPhase(q As Integer, Zf As Complex32) As DenseMatrix
        Return matA * U_Sec_FaultTriPhase(q, Zf)
    End Function
    ''' <summary>
    ''' I_Sec_FaultPhaseGND - Calculate the currents sequence at power network at fault phase to ground
    ''' </summary>
    ''' <param name="q_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents sequence noded</returns>
    Public Function I_Sec_FaultPhaseGND(q_name As String, Zf As Complex32) As DenseMatrix
        Return I_Sec_FaultPhaseGND(GetNodeIndex(q_name), Zf)
    End Function

    ''' <summary>
    ''' I_Sec_FaultPhaseGND - Calculate the currents sequence at power network at fault phase to ground
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents sequence noded</returns>
    Public Function I_Sec_FaultPhaseGND(q As Integer, Zf As Complex32) As DenseMatrix
        Try
            Dim z11 As Complex32 = Z1.At(q - 1, q - 1)
            Dim z22 As Complex32 = Z2.At(q - 1, q - 1)
            ' The zero-sequence matrix keeps its own node list, built from a different branch
            ' ordering, so the fault node is looked up there by name and its position may differ
            ' from q.
            Dim r As Integer = _z0.Nodes.FindIndex(Function(x) x.name = Nodes(q).name)
            Dim z00 As Complex32 = Z0.At(r - 1, r - 1)

            ' Phase-to-ground: the three sequence networks are in series with 3·Zf, so I0 = I1 =
            ' I2. Example with Z0 = Z1 = Z2 = j0.1, Zf = 0 and E = 1: I = 1/j0.3 = -j3.333, and
            ' matA gives Ia = 3·I = -j10 with Ib = Ic = 0.
            Dim iSec1 = E / (z00 + z11 + z22 + 3 * Zf)

            Return DenseMatrix.OfArray(New Complex32(,) {{iSec1}, {iSec1}, {iSec1}})
        Catch ex As Exception
            ' Any failure while reading the diagonal entries returns zero for all three sequences
            ' instead of throwing.
            Return DenseMatrix.OfArray(New Complex32(,) {{Complex32.Zero}, {Complex32.Zero}, {Complex32.Zero}})
        End Try
    End Function


    ''' <summary>
    ''' I_FaultPhaseGND - Calculate the currents phase at power network at fault phase to ground
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents phase noded</returns>
    Public Function I_FaultPhaseGND(node_name As String, Zf As Complex32) As DenseMatrix
        Return I_FaultPhaseGND(GetNodeIndex(node_name), Zf)
    End Function
    ''' <summary>
    ''' I_FaultPhaseGND - Calculate the currents phase at power network at fault phase to ground
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents phase noded</returns>
    Public Function I_FaultPhaseGND(q As Integer, Zf As Complex32) As DenseMatrix
        Return matA * I_Sec_FaultPhaseGND(q, Zf)
    End Function

    ''' <summary>
    ''' U_Sec_FaultPhaseGND - Calculate the voltages sequence at power network at fault phase to ground
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage sequence noded</returns>
    Public Function U_Sec_FaultPhaseGND(node_name As String, Zf As Complex32) As DenseMatrix
        Return U_Sec_FaultPhaseGND(GetNodeIndex(node_name), Zf)
    End Function

    ''' <summary>
    ''' U_Sec_FaultPhaseGND - Calculate the voltages sequence at power network at fault phase to ground
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage sequence noded</returns>
    Public Function U_Sec_FaultPhaseGND(q As Integer, Zf As Complex32) As DenseMatrix
        Dim iSec As DenseMatrix = I_Sec_FaultPhaseGND(q, Zf)
        Dim r As Integer = _z0.Nodes.FindIndex(Function(x) x.name = Nodes(q).name)

        Try
            ' Thevenin view at the fault node: only the positive network holds the source E, so U1
            ' = E - Z1·I1, while U0 = -Z0·I0 and U2 = -Z2·I2.
            Return DenseMatrix.OfArray(New Complex32(,) {{-Z0.At(r - 1, r - 1) * iSec.At(0, 0)}, {E - Z1.At(q - 1, q - 1) * iSec.At(1, 0)}, {-Z2.At(q - 1, q - 1) * iSec.At(2, 0)}})
        Catch
            ' On failure the prefault state is returned: E in the positive sequence and zero in
            ' the others.
            Return DenseMatrix.OfArray(New Complex32(,) {{Complex32.Zero}, {E}, {Complex32.Zero}})
        End Try
    End Function

    ''' <summary>
    ''' U_FaultPhaseGND - Calculate the voltages phase at power network at fault phase to ground
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage phase noded</returns>
    Public Function U_FaultPhaseGND(node_name As String, Zf As Complex32) As DenseMatrix
        Return U_FaultPhaseGND(GetNodeIndex(node_name), Zf)
    End Function

    ''' <summary>
    ''' U_FaultPhaseGND - Calculate the voltages phase at power network at fault phase to ground
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage phase noded</returns>
    Public Function U_FaultPhaseGND(q As Integer, Zf As Complex32) As DenseMatrix
        Return matA * U_Sec_FaultPhaseGND(q, Zf)
    End Function


    ''' <summary>
    ''' I_Sec_FaultPhasePhase - Calculate the currents sequence at power network at fault phase to phase
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents sequence noded</returns>
    Public Function I_Sec_FaultPhasePhase(node_name As String, Zf As Complex32) As DenseMatrix
        Return I_Sec_FaultPhasePhase(GetNodeIndex(node_name), Zf)
    End Function

    ''' <summary>
    ''' I_Sec_FaultPhasePhase - Calculate the currents sequence at power network at fault phase to phase
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents sequence noded</returns>
    Public Function I_Sec_FaultPhasePhase(q As Integer, Zf As Complex32) As DenseMatrix
        Dim z11 As Complex32 = Z1.At(q - 1, q - 1)
        Dim z22 As Complex32 = Z2.At(q - 1, q - 1)

        ' Phase-to-phase: the positive and negative networks are joined through Zf and there is no
        ' zero-sequence path. Example with Z1 = Z2 = j0.1, Zf = 0 and E = 1: I1 = -j5, phase a
        ' gets I1 + I2 = 0, and phase b gets (a² - a)·I1 = -j√3·(-j5) ≈ -8.66.
        Dim iSec1 = E / (z11 + z22 + Zf)

        Return DenseMatrix.OfArray(New Complex32(,) {{0}, {iSec1}, {-iSec1}})
    End Function


    ''' <summary>
    ''' I_FaultPhasePhase - Calculate the currents phase at power network at fault phase to phase
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents phase noded</returns>
    Public Function I_FaultPhasePhase(node_name As String, Zf As Complex32) As DenseMatrix
        Return I_FaultPhasePhase(GetNodeIndex(node_name), Zf)
    End Function
    ''' <summary>
    ''' I_FaultPhasePhase - Calculate the currents phase at power network at fault phase to phase
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents phase noded</returns>
    Public Function I_FaultPhasePhase(q As Integer, Zf As Complex32) As DenseMatrix
        Return matA * I_Sec_FaultPhasePhase(q, Zf)
    End Function

    ''' <summary>
    ''' U_Sec_FaultPhasePhase - Calculate the voltages sequence at power network at fault phase to phase
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage sequence noded</returns>
    Public Function U_Sec_FaultPhasePhase(node_name As String, Zf As Complex32) As DenseMatrix
        Return U_Sec_FaultPhasePhase(GetNodeIndex(node_name), Zf)
    End Function

    ''' <summary>
    ''' U_Sec_FaultPhasePhase - Calculate the voltages sequence at power network at fault phase to phase
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage sequence noded</returns>
    Public Function U_Sec_FaultPhasePhase(q As Integer, Zf As Complex32) As DenseMatrix
        Dim iSec = I_Sec_FaultPhasePhase(q, Zf)
        ' The zero-sequence voltage is fixed at zero, matching the zero-sequence current of this
        ' fault type.
        Return DenseMatrix.OfArray(New Complex32(,) {{Complex32.Zero}, {E - Z1.At(q - 1, q - 1) * iSec.At(1, 0)}, {-Z2.At(q - 1, q - 1) * iSec.At(2, 0)}})
    End Function



    ''' <summary>
    ''' U_FaultPhasePhase - Calculate the voltages phase at power network at fault phase to phase
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage phase noded</returns>
    Public Function U_FaultPhasePhase(node_name As String, Zf As Complex32) As DenseMatrix
        Return U_FaultPhasePhase(GetNodeIndex(node_name), Zf)
    End Function
    ''' <summary>
    ''' U_FaultPhasePhase - Calculate the voltages phase at power network at fault phase to phase
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage phase noded</returns>
    Public Function U_FaultPhasePhase(q As Integer, Zf As Complex32) As DenseMatrix
        Return matA * U_Sec_FaultPhasePhase(q, Zf)
    End Function

    ''' <summary>
    ''' I_Sec_FaultPhasePhaseGND - Calculate the voltages sequence at power network at fault phase to phase to ground
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents sequence noded</returns>
    Public Function I_Sec_FaultPhasePhaseGND(node_name As String, Zf As Complex32) As DenseMatrix
        Return I_Sec_FaultPhasePhaseGND(GetNodeIndex(node_name), Zf)
    End Function
    ''' <summary>
    ''' I_Sec_FaultPhasePhaseGND - Calculate the voltages sequence at power network at fault phase to phase to ground
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents sequence noded</returns>
    Public Function I_Sec_FaultPhasePhaseGND(q As Integer, Zf As Complex32) As DenseMatrix
        Dim z11 As Complex32 = Z1.At(q - 1, q - 1)
        Dim z22 As Complex32 = Z2.At(q - 1, q - 1)

        Try
            Dim r As Integer = _z0.Nodes.FindIndex(Function(x) x.name = Nodes(q).name)
            Dim z00 As Complex32 = Z0.At(r - 1, r - 1)

            ' Phase-to-phase-to-ground: Z1 in series with Z2 in parallel with (Z0 + 3Zf). Example
            ' with all impedances j0.1 and Zf = 0: Z2 || Z0 = j0.05, so I1 = 1/j0.15 = -j6.667.
            Dim iSec1 = E / (z11 + (z22 * (z00 + 3 * Zf)) / (z22 + z00 + 3 * Zf))

            ' The zero-sequence entry is the share Z2/(Z2 + Z0 + 3Zf) of I1 with opposite sign, and
            ' the negative-sequence entry the rest, so that Ia = 0. With the example above, I0 =
            ' I2 = +j3.333.
            Return DenseMatrix.OfArray(New Complex32(,) {{-iSec1 * (z22 / (z22 + z00 + 3 * Zf))}, {iSec1}, {-iSec1 * ((z00 + 3 * Zf) / (z22 + z00 + 3 * Zf))}})
        Catch
            ' Used when the zero-sequence entry cannot be read: with no zero-sequence path no
            ' current reaches ground, so the fault is the bolted phase-to-phase one.
            Return I_Sec_FaultPhasePhase(q, Complex32.Zero)
        End Try
    End Function

    ''' <summary>
    ''' I_FaultPhasePhaseGND - Calculate the currents phase at power network at fault phase to phase to ground
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents phase noded</returns>
    Public Function I_FaultPhasePhaseGND(node_name As String, Zf As Complex32) As DenseMatrix
        Return I_FaultPhasePhaseGND(GetNodeIndex(node_name), Zf)
    End Function
    ''' <summary>
    ''' I_FaultPhasePhaseGND - Calculate the currents phase at power network at fault phase to phase to ground
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of currents phase noded</returns>
    Public Function I_FaultPhasePhaseGND(q As Integer, Zf As Complex32) As DenseMatrix
        Return matA * I_Sec_FaultPhasePhaseGND(q, Zf)
    End Function

    ''' <summary>
    ''' U_Sec_FaultPhasePhaseGND - Calculate the voltages sequence at power network at fault phase to phase to ground
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage sequence noded</returns>
    Public Function U_Sec_FaultPhasePhaseGND(node_name As String, Zf As Complex32) As DenseMatrix
        Return U_Sec_FaultPhasePhaseGND(GetNodeIndex(node_name), Zf)
    End Function

    ''' <summary>
    ''' U_Sec_FaultPhasePhaseGND - Calculate the voltages sequence at power network at fault phase to phase to ground
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage sequence noded</returns>
    Public Function U_Sec_FaultPhasePhaseGND(q As Integer, Zf As Complex32) As DenseMatrix
        Dim iSec As DenseMatrix = I_Sec_FaultPhasePhaseGND(q, Zf)

        Try
            Dim r As Integer = _z0.Nodes.FindIndex(Function(x) x.name = Nodes(q).name)

            Return DenseMatrix.OfArray(New Complex32(,) {{-Z0.At(r - 1, r - 1) * iSec.At(0, 0)}, {E - Z1.At(q - 1, q - 1) * iSec.At(1, 0)}, {-Z2.At(q - 1, q - 1) * iSec.At(2, 0)}})
        Catch
            ' Without a zero-sequence entry the zero-sequence voltage is reported as zero;
            ' positive and negative are still computed.
            Return DenseMatrix.OfArray(New Complex32(,) {{Complex32.Zero}, {E - Z1.At(q - 1, q - 1) * iSec.At(1, 0)}, {-Z2.At(q - 1, q - 1) * iSec.At(2, 0)}})
        End Try
    End Function


    ''' <summary>
    ''' U_FaultPhasePhaseGND - Calculate the voltages phase at power network at fault phase to phase to ground
    ''' </summary>
    ''' <param name="node_name">Name of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage phase noded</returns>
    Public Function U_FaultPhasePhaseGND(node_name As String, Zf As Complex32) As DenseMatrix
        Return U_FaultPhasePhaseGND(GetNodeIndex(node_name), Zf)
    End Function
    ''' <summary>
    ''' U_FaultPhasePhaseGND - Calculate the voltages phase at power network at fault phase to phase to ground
    ''' </summary>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Zf">Impedance of fault (Ohm)</param>
    ''' <returns>Matrix of voltage phase noded</returns>
    Public Function U_FaultPhasePhaseGND(q As Integer, Zf As Complex32) As DenseMatrix
        Return matA * U_Sec_FaultPhasePhaseGND(q, Zf)
    End Function


    ''' <summary>
    ''' U_Sec_Node - Calculate a voltages sequence at powernetwork with contribution of currents injections (Ia) at node fault (usually one phase fault with/no fault impedance)
    ''' </summary>
    ''' <param name="i">Index of node</param>
    ''' <param name="Ia">Matrix of seq-currents injections to node (usually one phase fault currents)</param>
    ''' <returns>Matrix of sequence voltages to node</returns>
    Public Function U_Sec_Node(i As Integer, q As Integer, Ia As DenseMatrix) As DenseMatrix
        Try
            Dim r As Integer = _z0.Nodes.FindIndex(Function(x) x.name = Nodes(q).name)
            Dim s As Integer = _z0.Nodes.FindIndex(Function(x) x.name = Nodes(i).name)

            ' Row i - 1 with column q - 1 is the transfer impedance between node i and the fault
            ' node, so this gives the voltage at node i caused by the injection Ia at q. In Z0 the
            ' same two nodes sit at s and r, their places in _z0.Nodes.
            Return DenseMatrix.OfArray(New Complex32(,) {{-Z0.At(s - 1, r - 1) * Ia.At(0, 0)}, {E - Z1.At(i - 1, q - 1) * Ia.At(1, 0)}, {-Z2.At(i - 1, q - 1) * Ia.At(2, 0)}})
        Catch
            ' If the zero-sequence entry cannot be read, the zero-sequence voltage at node i is
            ' reported as zero.
            Return DenseMatrix.OfArray(New Complex32(,) {{Complex32.Zero}, {E - Z1.At(i - 1, q - 1) * Ia.At(1, 0)}, {-Z2.At(i - 1, q - 1) * Ia.At(2, 0)}})
        End Try
    End Function

    ''' <summary>
    ''' U_Sec_Node - Calculate a voltages sequence at powernetwork with contribution of currents injections (Ia) at node fault (usually one phase fault with/no fault impedance)
    ''' </summary>
    ''' <param name="i">Name of first node</param>
    ''' <param name="Ia">Matrix of seq-currents injections to node (usually one phase fault currents)</param>
    ''' <returns>Matrix of sequence voltages to node</returns>
    Public Function U_Sec_Node(i As String, q As String, Ia As DenseMatrix) As DenseMatrix
        Return U_Sec_Node(GetNodeIndex(i), GetNodeIndex(q), Ia)
    End Function

    ''' <summary>
    ''' U_Node - Calculate a voltages at powernetwork with contribution of currents injections (Ia) at node fault (usually one phase fault with/no fault impedance)
    ''' </summary>
    ''' <param name="i">Index of node</param>
    ''' <param name="Ia">Matrix of seq-currents injections to node (usually one phase fault currents)</param>
    ''' <returns>Matrix of phase voltages to node</returns>
    Public Function U_Node(i As Integer, q As Integer, Ia As DenseMatrix) As DenseMatrix
        Return matA * U_Sec_Node(i, q, Ia)
    End Function

    ''' <summary>
    ''' U_Node - Calculate a voltages at powernetwork with contribution of currents injections (Ia) at node fault (usually one phase fault with/no fault impedance)
    ''' </summary>
    ''' <param name="i">Index of node</param>
    ''' <param name="Ia">Matrix of seq-currents injections to node (usually one phase fault currents)</param>
    ''' <returns>Matrix of phase voltages to node</returns>
    Public Function U_Node(i As String, q As String, Ia As DenseMatrix) As DenseMatrix
        Return U_Node(GetNodeIndex(i), GetNodeIndex(q), Ia)
    End Function


    ''' <summary>
    ''' I_Sec_Node - Calculate a sequence currents that are flowing from node 1 to node 2 of branch that path by there
    ''' </summary>
    ''' <param name="i">Index of node 1</param>
    ''' <param name="j">Index of node 2</param>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Ia">Matrix of seq-currents injections to node (usually one phase fault currents)</param>
    ''' <returns>Matrix of sequence currents (x=0,y=0,z=0)</returns>
    ''' <remarks>If sequence impedance not exist equal 0</remarks>
    Public Function I_Sec_Node(i As Integer, j As Integer, q As Integer, Ia As DenseMatrix) As DenseMatrix
        ' Index 0 is GND, which has no matrix row, so its sequence voltages are taken as zero.
        Dim uSecI As DenseMatrix = If(i = 0, DenseMatrix.OfArray(New Complex32(,) {{Complex32.Zero}, {Complex32.Zero}, {Complex32.Zero}}), U_Sec_Node(i, q, Ia))
        Dim uSecJ As DenseMatrix = U_Sec_Node(j, q, Ia)
        ' The branch is found whichever of its nodes is stored first; the flow is from i to j.
        Dim branchs = GetSecBranchs(If(ExistsBranch(Nodes(i), Nodes(j)), FindBranch(Me.Nodes(i), Nodes(j)), FindBranch(Nodes(j), Nodes(i))))
        Dim iSecFlow(2, 0) As Complex32

        ' Branch current per sequence is (Ui - Uj)/z. A branch with no zero-sequence impedance
        ' carries no zero-sequence current.
        iSecFlow(0, 0) = If(branchs.Item1 IsNot Nothing, (uSecI.At(0, 0) - uSecJ.At(0, 0)) / branchs.Item1.Item1, 0)
        iSecFlow(1, 0) = If(branchs.Item2 IsNot Nothing, (uSecI.At(1, 0) - uSecJ.At(1, 0)) / branchs.Item2.Item1, 0)
        iSecFlow(2, 0) = If(branchs.Item3 IsNot Nothing, (uSecI.At(2, 0) - uSecJ.At(2, 0)) / branchs.Item3.Item1, 0)

        Return DenseMatrix.OfArray(iSecFlow)
    End Function

    ''' <summary>
    ''' I_Sec_Node - Calculate a sequence currents that are flowing from node 1 to node 2 of branch that path by there
    ''' </summary>
    ''' <param name="i">Index of node 1</param>
    ''' <param name="j">Index of node 2</param>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Ia">Matrix of seq-currents injections to node (usually one phase fault currents)</param>
    ''' <returns>Matrix of sequence currents (x=0,y=0,z=0)</returns>
    ''' <remarks>If sequence impedance not exist equal 0</remarks>
    Public Function I_Sec_Node(i As String, j As String, q As String, Ia As DenseMatrix) As DenseMatrix
        Return I_Sec_Node(GetNodeIndex(i), GetNodeIndex(j), GetNodeIndex(q), Ia)
    End Function

    ''' <summary>
    ''' I_Node - Calculate a phase currents that are flowing from node 1 to node 2 of branch that path by there
    ''' </summary>
    ''' <param name="i">Index of node 1</param>
    ''' <param name="j">Index of node 2</param>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Ia">Matrix of seq-currents injections to node (usually one phase fault currents)</param>
    ''' <returns>Matrix of phase currents (x=0,y=0,z=0)</returns>
    ''' <remarks>If sequence impedance not exist equal 0</remarks>
    Public Function I_Node(i As Integer, j As Integer, q As Integer, Ia As DenseMatrix) As DenseMatrix
        Return matA * I_Sec_Node(i, j, q, Ia)
    End Function

    ''' <summary>
    ''' I_Node - Calculate a phase currents that are flowing from node 1 to node 2 of branch that path by there
    ''' </summary>
    ''' <param name="i">Index of node 1</param>
    ''' <param name="j">Index of node 2</param>
    ''' <param name="q">Index of fault node</param>
    ''' <param name="Ia">Matrix of seq-currents injections to node (usually one phase fault currents)</param>
    ''' <returns>Matrix of phase currents (x=0,y=0,z=0)</returns>
    ''' <remarks>If sequence impedance not exist equal 0</remarks>
    Public Function I_Node(i As String, j As String, q As String, Ia As DenseMatrix) As DenseMatrix
        Return I_Node(GetNodeIndex(i), GetNodeIndex(j), GetNodeIndex(q), Ia)
    End Function

#End Region

    Public Function GetNodeIndex(node_name As String) As Integer
        ' An unknown name gives -1.
        Return Nodes.IndexOf(Nodes.Find(Function(x) x.name = node_name))
    End Function

End Class
