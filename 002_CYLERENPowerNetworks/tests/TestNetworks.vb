''' <summary>
''' Networks and checks shared by the tests. Impedances are per unit, E = 1.
''' </summary>
Module TestNetworks
    Function J(x As Single) As Complex32
        Return New Complex32(0, x)
    End Function

    Function Br(name As String, n1 As String, n2 As String, type As PowerItemTypes, z1 As Complex32, Optional z2 As Complex32 = Nothing, Optional z0 As Complex32 = Nothing,
                Optional zt As Complex32 = Nothing, Optional ztt As Complex32 = Nothing, Optional cnn1 As PowerConnectionTypes = 0, Optional cnn2 As PowerConnectionTypes = 0) As Branch
        Dim item As New PowerItem With {.PowerItemType = type, .Z1 = z1, .Z2 = z2, .Z0 = z0, .Zt = zt, .Ztt = ztt, .PowerCnnType1 = cnn1, .PowerCnnType2 = cnn2}
        Return New Branch(name, Tuple.Create(If(n1 = "GND", Node.GND, New Node(n1)), New Node(n2)), item)
    End Function

    ''' <summary>
    ''' GND-1 generator (Z0 + 3Zt = j0.2), 1-2 delta/wye_gnd transformer (ground-way j0.1 + 3·j0.1
    ''' at node 2), two j0.4 lines 2-3 (Z0 j1.2) that merge into j0.2 (Z0 j0.6), given out of
    ''' tree order and one of them reversed.
    ''' Z1 = Z2 diagonal j0.1, j0.2, j0.4; Z0 diagonal j0.2, j0.4, j1.0.
    ''' </summary>
    Function Radial() As PowerNetwork
        Dim net As New PowerNetwork(New List(Of Branch) From {
            Br("L1", "2", "3", PowerItemTypes.TransmisionLine, J(0.4), J(0.4), J(1.2)),
            Br("G", "GND", "1", PowerItemTypes.PowerGenerator, J(0.1), J(0.1), J(0.05), J(0.05)),
            Br("L2", "3", "2", PowerItemTypes.TransmisionLine, J(0.4), J(0.4), J(1.2)),
            Br("T", "1", "2", PowerItemTypes.PowerTransformer, J(0.1), z0:=J(0.1), ztt:=J(0.1), cnn1:=PowerConnectionTypes.delta, cnn2:=PowerConnectionTypes.wye_gnd)})
        net.CreateMatrix()
        Return net
    End Function

    Sub Near(expected As Complex32, actual As Complex32)
        Assert.True((expected - actual).Magnitude < 0.0005F, String.Format("expected {0}, got {1}", expected, actual))
    End Sub

    ''' <summary>
    ''' Checks a column of phase (or sequence) values a, b, c against the expected ones.
    ''' </summary>
    Sub Near(actual As LinearAlgebra.Matrix(Of Complex32), ParamArray expected As Complex32())
        For p = 0 To expected.Length - 1
            Near(expected(p), actual(p, 0))
        Next
    End Sub
End Module
