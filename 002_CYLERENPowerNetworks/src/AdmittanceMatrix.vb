' Builds a bus admittance matrix by stamping network elements onto a sparse complex matrix, with
' rows and columns indexed by node number minus one. Every public add method ends in two private
' stamps: one adds to a diagonal entry, the other subtracts from the symmetric pair of
' off-diagonal entries. The impedance variants invert their argument and delegate to the
' admittance variants. To grow the network, use AddNewNode and replace the caller's reference with
' its result before stamping any node past the old order.
Imports MathNet.Numerics

Public Class AdmittanceMatrix
    Inherits LinearAlgebra.Complex32.SparseMatrix

    Public Sub New(storage As LinearAlgebra.Storage.SparseCompressedRowMatrixStorage(Of Complex32))
        MyBase.New(storage)
    End Sub

    Public Sub New(order As Integer)
        Me.New(order, order)
    End Sub

    Public Sub New(rows As Integer, columns As Integer)
        MyBase.New(rows, columns)
    End Sub

    ''' <summary>
    ''' For y between nodes 1 and 2, entries (0,0) and (1,1) each gain y, and entries (0,1) and
    ''' (1,0) each lose y.
    ''' </summary>
    Public Sub AddAdmittanceBetweenTwoNodes(admittance As Complex32, startNode As Integer, endNode As Integer)
        AddAutoAdmittance(admittance, startNode)
        AddAutoAdmittance(admittance, endNode)
        AddMutualAdmittance(admittance, startNode, endNode)
    End Sub

    Public Sub AddShuntAdmittance(admittance As Complex32, node As Integer)
        AddAutoAdmittance(admittance, node)
    End Sub

    Public Sub AddShuntImpedance(impedance As Complex32, node As Integer)
        AddAutoAdmittance(1 / impedance, node)
    End Sub

    Public Sub AddImpedanceBetweenTwoNodes(impedance As Complex32, startNode As Integer, endNode As Integer)
        AddAdmittanceBetweenTwoNodes(1 / impedance, startNode, endNode)
    End Sub

    ''' <summary>
    ''' With k = 2 and y = 1, the start diagonal gains 1, the end diagonal gains 0.25 and both
    ''' off-diagonals lose 0.5.
    ''' </summary>
    Public Sub AddTransformerByAdmittance(admittance As Complex32, startNode As Integer, endNode As Integer, k As Single)
        AddMutualAdmittance(admittance / k, startNode, endNode)
        AddAutoAdmittance(admittance, startNode)
        AddAutoAdmittance(admittance / (k * k), endNode)
    End Sub

    Public Sub AddTransformerByImpedance(impedance As Complex32, startNode As Integer, endNode As Integer, k As Single)
        AddTransformerByAdmittance(1 / impedance, startNode, endNode, k)
    End Sub

    ''' <summary>
    ''' The same shunt value is added in full at each end; it is not split between them.
    ''' </summary>
    Public Sub AddTransmissionLinePI(serie As Complex32, shunt As Complex32, startNode As Integer, endNode As Integer)
        AddImpedanceBetweenTwoNodes(serie, startNode, endNode)
        AddShuntAdmittance(shunt, startNode)
        AddShuntAdmittance(shunt, endNode)
    End Sub

    ' Add ... It stamps a new admittance into the Admittance Matrix
    Private Sub AddAutoAdmittance(admittance As Complex32, node As Integer)
        Me.At(node - 1, node - 1, Me.At(node - 1, node - 1) + admittance)
    End Sub

    Private Sub AddMutualAdmittance(admittance As Complex32, startNode As Integer, endNode As Integer)
        Me.At(startNode - 1, endNode - 1, Me.At(startNode - 1, endNode - 1) - admittance)
        Me.At(endNode - 1, startNode - 1, Me.At(endNode - 1, startNode - 1) - admittance)
    End Sub

    ''' <summary>
    ''' A matrix cannot grow in place, so this gives back a new one, one node larger, that keeps
    ''' the entries.
    ''' </summary>
    Public Function AddNewNode() As AdmittanceMatrix
        ' The zero row goes at index RowCount and the zero column at the new ColumnCount, so the
        ' added node gets number old order plus one.
        Dim larger = Me.InsertRow(Me.RowCount, New LinearAlgebra.Complex32.SparseVector(Me.ColumnCount))
        larger = larger.InsertColumn(larger.ColumnCount, New LinearAlgebra.Complex32.SparseVector(larger.RowCount))
        Return New AdmittanceMatrix(larger.Storage)
    End Function

    ''' <summary>
    ''' The off-diagonal entry holds minus the branch admittance, so stamping it back zeroes that
    ''' entry and subtracts the same amount from both diagonals; transformer-ratio or shunt stamps
    ''' are not undone.
    ''' </summary>
    Public Sub RemoveBranch(startNode As Integer, endNode As Integer)
        Dim admittance As Complex32 = Me.At(startNode - 1, endNode - 1)
        AddAdmittanceBetweenTwoNodes(admittance, startNode, endNode)
    End Sub

End Class
