Imports CYLEREN.PowerNetworks
Imports MathNet.Numerics

' Builds GND-1 generator, 1-2 delta/wye_gnd transformer and 2-3 line, then faults node 3.
Module Program
    Sub Main()
        Dim generator As New PowerItem With {.PowerItemType = PowerItemTypes.PowerGenerator, .Z1 = New Complex32(0, 0.1F), .Z2 = New Complex32(0, 0.1F), .Z0 = New Complex32(0, 0.05F)}
        ' Z2 is left unset because transformers reuse Z1 for the negative sequence. With delta on
        ' side 1 and grounded wye on side 2, the zero-sequence network is cut at node 1 and
        ' reaches ground only from node 2.
        Dim transformer As New PowerItem With {.PowerItemType = PowerItemTypes.PowerTransformer, .PowerCnnType1 = PowerConnectionTypes.delta, .PowerCnnType2 = PowerConnectionTypes.wye_gnd, .Z1 = New Complex32(0, 0.1F), .Z0 = New Complex32(0, 0.1F)}
        Dim line As New PowerItem With {.PowerItemType = PowerItemTypes.TransmisionLine, .Z1 = New Complex32(0, 0.2F), .Z2 = New Complex32(0, 0.2F), .Z0 = New Complex32(0, 0.6F)}
        Dim n1 As New Node("1"), n2 As New Node("2"), n3 As New Node("3")

        ' One branch must start at Node.GND, or the constructor cannot order the network and
        ' throws.
        Dim network As New PowerNetwork(New List(Of Branch) From {
            New Branch("G1", Tuple.Create(Node.GND, n1), generator),
            New Branch("T1", Tuple.Create(n1, n2), transformer),
            New Branch("L1", Tuple.Create(n2, n3), line)})
        ' CreateMatrix has to run before Z1, Z2, Z0 or any fault method is used, since they all
        ' read the sequence matrices it builds.
        network.CreateMatrix()

        Console.WriteLine("Z1 =" & network.Z1.ToMatrixString())
        Console.WriteLine("Z2 =" & network.Z2.ToMatrixString())
        Console.WriteLine("Z0 =" & network.Z0.ToMatrixString())

        ' A zero fault impedance makes each fault below a bolted one.
        Dim zf = Complex32.Zero
        Show("Trifásica", network.I_FaultTriPhase("3", zf), network.U_FaultTriPhase("3", zf))
        Show("Fase-tierra", network.I_FaultPhaseGND("3", zf), network.U_FaultPhaseGND("3", zf))
        Show("Fase-fase", network.I_FaultPhasePhase("3", zf), network.U_FaultPhasePhase("3", zf))
        Show("Fase-fase-tierra", network.I_FaultPhasePhaseGND("3", zf), network.U_FaultPhasePhaseGND("3", zf))
    End Sub

    Sub Show(fault As String, i As LinearAlgebra.Matrix(Of Complex32), u As LinearAlgebra.Matrix(Of Complex32))
        Console.WriteLine("Falla {0} en el nodo 3", fault)
        For p = 0 To 2
            ' Each result is a three-row column whose rows 0 to 2 are phases a, b and c, which
            ' "abc"(p) labels by taking the p-th character of the string.
            Console.WriteLine("  {0}: I = {1}  U = {2}", "abc"(p), i(p, 0), u(p, 0))
        Next
    End Sub
End Module
