Public Class PowerNetworkTests
    Private ReadOnly sqrt3 As Single = CSng(Math.Sqrt(3))

    <Fact>
    Sub SequenceMatricesFollowTheTree()
        Dim net = Radial()
        Assert.Equal({"GND", "1", "2", "3"}, net.Nodes.Select(Function(n) n.name))
        For Each z In {net.Z1, net.Z2}
            Near(J(0.1), z(0, 0)) : Near(J(0.2), z(1, 1)) : Near(J(0.4), z(2, 2))
            Near(J(0.1), z(0, 2)) : Near(J(0.2), z(2, 1))
        Next
        ' The delta side is cut off in Z0; the grounded wye side sees the ground-way.
        Near(J(0.2), net.Z0(0, 0)) : Near(J(0.4), net.Z0(1, 1)) : Near(J(1.0), net.Z0(2, 2))
        Near(Complex32.Zero, net.Z0(0, 1)) : Near(Complex32.Zero, net.Z0(0, 2)) : Near(J(0.4), net.Z0(1, 2))
    End Sub

    <Fact>
    Sub ThreePhaseFault()
        Dim net = Radial()
        net.E = New Complex32(2, 0)
        ' I1 = E / (j0.4 + j0.1) = -j4; U = Zf·I.
        Near(net.I_FaultTriPhase("3", J(0.1)), J(-4), New Complex32(-2 * sqrt3, 2), New Complex32(2 * sqrt3, 2))
        Near(net.U_FaultTriPhase("3", J(0.1)), New Complex32(0.4, 0), New Complex32(-0.2, -0.2 * sqrt3), New Complex32(-0.2, 0.2 * sqrt3))
    End Sub

    <Fact>
    Sub PhaseToGroundFault()
        Dim net = Radial()
        ' I0 = I1 = I2 = 1 / (j0.4 + j0.4 + j1.0) = -j0.5556.
        Near(net.I_FaultPhaseGND("3", Complex32.Zero), J(-5 / 3.0F), Complex32.Zero, Complex32.Zero)
        Near(net.U_FaultPhaseGND("3", Complex32.Zero), Complex32.Zero, New Complex32(-5 / 6.0F, -sqrt3 / 2), New Complex32(-5 / 6.0F, sqrt3 / 2))
    End Sub

    <Fact>
    Sub PhaseToPhaseFault()
        Dim net = Radial()
        ' I1 = -I2 = 1 / j0.8 = -j1.25, Ib = -j√3·I1.
        Near(net.I_FaultPhasePhase("3", Complex32.Zero), Complex32.Zero, New Complex32(-1.25 * sqrt3, 0), New Complex32(1.25 * sqrt3, 0))
        Near(net.U_FaultPhasePhase("3", Complex32.Zero), Complex32.One, New Complex32(-0.5, 0), New Complex32(-0.5, 0))
    End Sub

    <Fact>
    Sub PhasePhaseGroundFault()
        Dim net = Radial()
        ' I1 = 1 / (j0.4 + j0.4 || j1.0) = -j1.4583, I0 = j0.4167, I2 = j1.0417: no current in phase a,
        ' and the faulted phases at zero voltage.
        Near(net.I_Sec_FaultPhasePhaseGND("3", Complex32.Zero), J(0.41667), J(-1.45833), J(1.04167))
        Near(net.I_FaultPhasePhaseGND("3", Complex32.Zero), Complex32.Zero, New Complex32(-1.25 * sqrt3, 0.625), New Complex32(1.25 * sqrt3, 0.625))
        Near(net.U_FaultPhasePhaseGND("3", Complex32.Zero), New Complex32(1.25, 0), Complex32.Zero, Complex32.Zero)
    End Sub

    <Fact>
    Sub NodeVoltagesAndBranchCurrentsDuringAFault()
        Dim net = Radial()
        Dim iSec = net.I_Sec_FaultPhaseGND("3", Complex32.Zero)
        ' U0 = -j0.4·I0, U1 = 1 - j0.2·I1, U2 = -j0.2·I2 at node 2.
        Near(net.U_Sec_Node("2", "3", iSec), New Complex32(-2 / 9.0F, 0), New Complex32(8 / 9.0F, 0), New Complex32(-1 / 9.0F, 0))
        Near(net.U_Node("2", "3", iSec), New Complex32(5 / 9.0F, 0))
        ' Each of the two equal lines carries half of the fault current.
        Near(net.I_Node("2", "3", "3", iSec), J(-5 / 6.0F), Complex32.Zero, Complex32.Zero)
        ' T is stored as 1-2; asked from 2 to 1, the whole fault current comes out negated.
        Near(net.I_Node("2", "1", "3", iSec), J(5 / 3.0F), Complex32.Zero, Complex32.Zero)
    End Sub

    <Fact>
    Sub BranchAndNodeLookUps()
        Dim net = Radial()
        Dim t = net.FindBranch(New Node("1"), New Node("2"))
        Assert.Equal("T", t.Name)
        Assert.Equal("T", net.FindBranch(t).Name)
        Assert.Equal("L1", net.FindBranch(New Node("2")).Name)
        Assert.True(net.ExistsBranch(New Node("2"), New Node("3")))
        Assert.False(net.ExistsBranch(New Node("2"), New Node("1")))
        Assert.True(net.ExistsNode(New Node("3")))
        Assert.False(net.ExistsNode(New Node("4")))
        Assert.Equal(3, net.GetNodeIndex("3"))
        Assert.Equal(-1, net.GetNodeIndex("4"))
    End Sub

    <Fact>
    Sub ZeroSequenceKeepsItsOwnNodeOrder()
        ' The GND-3 generator makes the zero-sequence tree visit 3 before 2.
        Dim net As New PowerNetwork(New List(Of Branch) From {
            Br("G1", "GND", "1", PowerItemTypes.PowerGenerator, J(0.1), J(0.1), J(0.05)),
            Br("T", "1", "2", PowerItemTypes.PowerTransformer, J(0.1), cnn1:=PowerConnectionTypes.wye_gnd, cnn2:=PowerConnectionTypes.delta),
            Br("L", "2", "3", PowerItemTypes.TransmisionLine, J(0.2), J(0.2), J(0.6)),
            Br("G3", "GND", "3", PowerItemTypes.PowerGenerator, J(0.4), J(0.4), J(0.2))})
        net.CreateMatrix()
        Assert.Equal({"GND", "1", "2", "3"}, net.Nodes.Select(Function(n) n.name))
        Near(net.I_FaultTriPhase("3", Complex32.Zero), J(-5))
        Near(net.I_FaultTriPhase("2", Complex32.Zero), J(-20 / 3.0F))
        Near(net.I_FaultPhaseGND("3", Complex32.Zero), J(-5))
        Near(net.I_FaultPhaseGND("2", Complex32.Zero), J(-30 / 11.0F))
        Dim iSec = net.I_Sec_FaultPhaseGND("3", Complex32.Zero)
        Near(net.U_Sec_Node("2", "3", iSec), New Complex32(-1 / 3.0F, 0))
        Near(net.U_Sec_Node("1", "3", iSec), Complex32.Zero)
        ' Fault at 2 (I0 = 1 / j1.1): U0 at 3 = -Z0(3,2)·I0 = -j0.2·I0.
        Near(net.U_Sec_Node("3", "2", net.I_Sec_FaultPhaseGND("2", Complex32.Zero)), New Complex32(-2 / 11.0F, 0))
    End Sub

    <Fact>
    Sub PhaseToGroundWithoutZeroSequencePathGivesNoCurrent()
        ' Two parallel wye/wye transformers pass no zero-sequence current, so node 2 has no row in Z0.
        Dim net As New PowerNetwork(New List(Of Branch) From {
            Br("G", "GND", "1", PowerItemTypes.PowerGenerator, J(0.1), J(0.1), J(0.05)),
            Br("T", "1", "2", PowerItemTypes.PowerTransformer, J(0.1), cnn1:=PowerConnectionTypes.wye, cnn2:=PowerConnectionTypes.wye),
            Br("T2", "1", "2", PowerItemTypes.PowerTransformer, J(0.1), cnn1:=PowerConnectionTypes.wye, cnn2:=PowerConnectionTypes.wye)})
        net.CreateMatrix()
        Near(net.I_FaultPhaseGND("2", Complex32.Zero), Complex32.Zero, Complex32.Zero, Complex32.Zero)
        Near(net.I_FaultPhaseGND("1", Complex32.Zero), J(-12))
        ' Phase-phase-ground at 2 is then phase-to-phase: I1 = -I2 = 1 / (j0.15 + j0.15).
        Near(net.I_Sec_FaultPhasePhaseGND("2", Complex32.Zero), Complex32.Zero, J(-10 / 3.0F), J(10 / 3.0F))
    End Sub

    <Fact>
    Sub ZeroSequenceTreeGoesOnPastATransformerThatBlocksIt()
        ' The delta/wye transformer cuts Z0 at 1-2, so 2-3 comes before any of its ends is placed,
        ' and 4 is placed before 2 and 3. Z1 at 2 = j0.2 || j0.4, at 3 = j0.3 || j0.3; Z0 at 2 = j0.7,
        ' at 3 = j0.4.
        Dim net As New PowerNetwork(New List(Of Branch) From {
            Br("G1", "GND", "1", PowerItemTypes.PowerGenerator, J(0.1), J(0.1), J(0.05)),
            Br("T", "1", "2", PowerItemTypes.PowerTransformer, J(0.1), cnn1:=PowerConnectionTypes.delta, cnn2:=PowerConnectionTypes.wye),
            Br("L23", "2", "3", PowerItemTypes.TransmisionLine, J(0.1), J(0.1), J(0.3)),
            Br("L34", "3", "4", PowerItemTypes.TransmisionLine, J(0.1), J(0.1), J(0.3)),
            Br("G4", "GND", "4", PowerItemTypes.PowerGenerator, J(0.2), J(0.2), J(0.1))})
        net.CreateMatrix()
        Near(net.I_FaultPhaseGND("2", Complex32.Zero), J(-90 / 29.0F))
        Near(net.I_FaultPhaseGND("3", Complex32.Zero), J(-30 / 7.0F))
    End Sub

    <Fact>
    Sub NetworkWithoutBranchFromGroundCannotBeOrdered()
        Assert.ThrowsAny(Of Exception)(Function() New PowerNetwork(New List(Of Branch) From {Br("L", "1", "2", PowerItemTypes.TransmisionLine, J(0.1))}))
    End Sub
End Class
