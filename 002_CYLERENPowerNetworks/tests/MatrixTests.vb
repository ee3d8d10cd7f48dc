Public Class MatrixTests
    Private ReadOnly one As Complex32 = Complex32.One

    <Fact>
    Sub ImpedanceMatrixStepByStep()
        Dim z As New ImpedanceMatrix(one)
        z.AddTreeBranch(one, 0, 2)
        z.AddLinkBranch(one, 1, 2)
        Near(New Complex32(2 / 3.0F, 0), z.Matrix(0, 0)) : Near(New Complex32(1 / 3.0F, 0), z.Matrix(0, 1))
        Near(New Complex32(1 / 3.0F, 0), z.Matrix(1, 0)) : Near(New Complex32(2 / 3.0F, 0), z.Matrix(1, 1))
        z.RemoveBranchLink(2, 1)
        Near(one, z.Matrix(0, 0)) : Near(Complex32.Zero, z.Matrix(0, 1)) : Near(one, z.Matrix(1, 1))
        Assert.Equal(2, z.BranchCount)
        ' Taking the only branch to the last node away drops that node.
        z.RemoveBranchLink(0, 2)
        Assert.Equal(1, z.NodeCount)
        ' Zqq = K²(Zpp + z) and Zpq = K·Zpp.
        Dim k As New ImpedanceMatrix(New Complex32(0.2, 0))
        k.AddTreeBranch(New Complex32(0.1, 0), 2, 1, 2)
        Near(New Complex32(1.2, 0), k.Matrix(1, 1)) : Near(New Complex32(0.4, 0), k.Matrix(0, 1))
        ' A second branch from the reference to node 1 is a link: Z - Z(:,1)·Z(1,:) / (Z11 + z).
        k.AddLinkBranch(New Complex32(0.2, 0), 0, 1)
        Near(New Complex32(0.1, 0), k.Matrix(0, 0)) : Near(New Complex32(0.2, 0), k.Matrix(0, 1)) : Near(New Complex32(0.8, 0), k.Matrix(1, 1))
    End Sub

    <Fact>
    Sub ImpedanceMatrixRejectsWrongBranches()
        Dim z As New ImpedanceMatrix(one)
        z.AddTreeBranch(one, 0, 2)
        Assert.Throws(Of ArgumentException)(Sub() z.AddTreeBranch(one, 0, 1, 3))
        Assert.Throws(Of ArgumentException)(Sub() z.AddLinkBranch(one, -1, 1, 2))
        Assert.Throws(Of ArgumentException)(Sub() z.AddLinkBranch(one, 2, 2))
        ' A tree branch must not end at a node already in the matrix.
        Assert.Throws(Of ArgumentException)(Sub() z.AddTreeBranch(one, 0, 2))
    End Sub

    <Fact>
    Sub AdmittanceMatrixStamps()
        Dim y As New AdmittanceMatrix(2)
        y.AddTransformerByAdmittance(one, 1, 2, 2)
        Near(one, y(0, 0)) : Near(New Complex32(0.25, 0), y(1, 1))
        Near(New Complex32(-0.5, 0), y(0, 1)) : Near(New Complex32(-0.5, 0), y(1, 0))

        Dim line As New AdmittanceMatrix(2)
        line.AddTransmissionLinePI(New Complex32(0.5, 0), J(0.1), 1, 2)
        Near(New Complex32(2, 0.1), line(0, 0)) : Near(New Complex32(-2, 0), line(0, 1))
        ' Removing the branch leaves only the shunt parts.
        line.RemoveBranch(1, 2)
        Near(J(0.1), line(0, 0)) : Near(J(0.1), line(1, 1)) : Near(Complex32.Zero, line(1, 0))

        Dim larger = line.AddNewNode()
        Assert.Equal(3, larger.RowCount) : Assert.Equal(3, larger.ColumnCount)
        Near(J(0.1), larger(1, 1)) : Near(Complex32.Zero, larger(2, 2))
        larger.AddShuntImpedance(J(0.5), 3)
        Near(J(-2), larger(2, 2))
    End Sub
End Class
