''' <summary>
''' Checks which impedance Branch.GetBranch gives for each sequence and item type, and how
''' Branch.ToString describes each type, building single branches with the J and Br helpers. A
''' generator's zero sequence is Z0 plus three times Zt, so j0.05 + 3·0.1 gives 0.3 + j0.05, while
''' lines and shunts return their Z0 unchanged. Trafo sets Z1 j0.1, Z2 j9, Z0 j0.2, Zt j0.01 and Ztt
''' j0.02, so a negative sequence of j0.1 shows that Z2 is ignored. In the zero sequence,
''' wye_gnd/wye_gnd adds 3·Zt and 3·Ztt (j0.29), wye_gnd/delta adds only 3·Zt (j0.23), and
''' delta/wye_gnd adds only 3·Ztt (j0.26). An ungrounded wye on either side, or delta on both sides,
''' gives Nothing. In ToString, the name "No Name" is left out and motors print an empty string.
''' </summary>
Public Class BranchTests
    Private Function Trafo(cnn1 As PowerConnectionTypes, cnn2 As PowerConnectionTypes) As Branch
        Return Br("T", "1", "2", PowerItemTypes.PowerTransformer, J(0.1), J(9), J(0.2), J(0.01), J(0.02), cnn1, cnn2)
    End Function

    <Fact>
    Sub SequenceBranchPerType()
        Dim gen = Br("G", "GND", "1", PowerItemTypes.PowerGenerator, J(0.1), J(0.2), J(0.05), New Complex32(0.1, 0))
        Near(J(0.1), gen.GetBranch(SecuenceTypes.Positive).Item1)
        Near(J(0.2), gen.GetBranch(SecuenceTypes.Negative).Item1)
        Near(New Complex32(0.3, 0.05), gen.GetBranch(SecuenceTypes.Zero).Item1)
        Assert.Equal(1.0F, gen.GetBranch(SecuenceTypes.Zero).Item2)
        Near(J(0.6), Br("L", "1", "2", PowerItemTypes.TransmisionLine, J(0.2), J(0.2), J(0.6)).GetBranch_SecZero.Item1)
        Near(J(0.3), Br("S", "GND", "1", PowerItemTypes.Shunt, J(0.1), z0:=J(0.3)).GetBranch_SecZero.Item1)

        ' Transformers use Z1 for the negative sequence.
        Near(J(0.1), Trafo(PowerConnectionTypes.delta, PowerConnectionTypes.wye_gnd).GetBranch_SecNegative.Item1)
        Near(J(0.29), Trafo(PowerConnectionTypes.wye_gnd, PowerConnectionTypes.wye_gnd).GetBranch_SecZero.Item1)
        Near(J(0.23), Trafo(PowerConnectionTypes.wye_gnd, PowerConnectionTypes.delta).GetBranch_SecZero.Item1)
        Near(J(0.26), Trafo(PowerConnectionTypes.delta, PowerConnectionTypes.wye_gnd).GetBranch_SecZero.Item1)
        Assert.Null(Trafo(PowerConnectionTypes.wye_gnd, PowerConnectionTypes.wye).GetBranch_SecZero)
        Assert.Null(Trafo(PowerConnectionTypes.wye, PowerConnectionTypes.wye_gnd).GetBranch_SecZero)
        Assert.Null(Trafo(PowerConnectionTypes.delta, PowerConnectionTypes.delta).GetBranch_SecZero)
    End Sub

    <Fact>
    Sub DescribesEachType()
        Dim z = J(0.5).ToString()
        Assert.Equal("L1:  Z+=" & z & " Z0=" & z, Br("L1", "1", "2", PowerItemTypes.TransmisionLine, J(0.5), z0:=J(0.5)).ToString())
        Assert.Equal(" Z+=" & z & " ", Br("No Name", "1", "2", PowerItemTypes.TransmisionLine, J(0.5)).ToString())
        Assert.Equal("Xcc=" & z & " Ztt= " & z, Br("T", "1", "2", PowerItemTypes.PowerTransformer, J(0.5), ztt:=J(0.5)).ToString())
        Assert.Equal("Z+= " & z & " Z-= " & z & " ", Br("G", "GND", "1", PowerItemTypes.PowerGenerator, J(0.5), J(0.5)).ToString())
        Assert.Equal("Z= " & z & " ", Br("S", "GND", "1", PowerItemTypes.Shunt, J(0.5), z0:=J(0.1)).ToString())
        Assert.Equal("", Br("M", "GND", "1", PowerItemTypes.PowerMotor, J(0.5)).ToString())
    End Sub
End Class
