' Describes a network element as a structure of impedances and winding connections, and wraps it
' with a name and a node pair as a branch. GetBranch picks the impedance that each
' symmetrical-component sequence sees. Positive sequence uses Z1. Negative sequence uses Z2,
' except for transformers. Zero sequence adds three times the grounding impedances, according to
' the element type and both winding connections. Where a type or winding pair gives no
' zero-sequence value it returns Nothing, so callers must test for it. ToString builds a short
' label from the nonzero impedances of each element type.
Imports MathNet.Numerics

''' <summary>
''' Power System Item
''' </summary>
Public Structure PowerItem
    ' No nos pilla nada por defecto, puede ser un simple transmisionline (R,L,C)
    ' o bien desde una maquina electrica hasta un transformador.
    Public Property PowerItemType As PowerItemTypes
    ' Los primeros son para los trafos, será Dyn11 o Yy0 siempre.
    ' en cuanto al tema de los generadores, un Y:Y:D y tal...
    Public Property PowerCnnType1 As PowerConnectionTypes
    Public Property PowerCnnType2 As PowerConnectionTypes
    ' La fem del generador y luego las impedancias de por ahí
    Public Property E As Complex32
    ' : Zcc para los Transformadores
    Public Property Z1 As Complex32
    Public Property Z2 As Complex32
    Public Property Z0 As Complex32
    Public Property Zt As Complex32
    Public Property Ztt As Complex32
End Structure

''' <summary>
''' BranchStructure
''' </summary>
Public Structure Branch
    Public Property Nodes As Tuple(Of Node, Node)
    Public Property Name As String
    Public Property Item As PowerItem

    Public Sub New(ByVal name As String, ByVal nodes As Tuple(Of Node, Node), ByVal item As PowerItem)
        Me.Name = name
        Me.Nodes = nodes
        Me.Item = item
    End Sub

    ''' <summary>
    ''' Returns the criterion branch
    ''' </summary>
    ''' <returns>Tuple(a1,b) / a1 value, b equal 1 or -1</returns>
    Public Function GetBranch(secuencia As SecuenceTypes) As Tuple(Of Complex32, Single)
        ' Stays Nothing for any item type or winding pair that no case below assigns.
        Dim result As Tuple(Of Complex32, Single) = Nothing

        Select Case secuencia
            Case SecuenceTypes.Positive ' Secuencia positiva
                ' The second element is 1.0 in every case that assigns a result here.
                result = Tuple.Create(Me.Item.Z1, 1.0F)
            Case SecuenceTypes.Negative ' Secuencia negativa
                ' Transformers reuse the positive-sequence impedance for negative sequence.
                If Me.Item.PowerItemType = PowerItemTypes.PowerTransformer Then ' Transformadores
                    result = Tuple.Create(Me.Item.Z1, 1.0F)
                Else ' Generadores / Motores (TIPO A!!!!!)
                    result = Tuple.Create(Me.Item.Z2, 1.0F)
                End If
            Case SecuenceTypes.Zero
                ' Shunt
                ' Generador
                ' Trafo
                Select Case Me.Item.PowerItemType
                    Case PowerItemTypes.Shunt
                        result = Tuple.Create(Me.Item.Z0, 1.0F)
                    Case PowerItemTypes.PowerGenerator
                        ' The grounding impedance is tripled because the three equal zero-sequence
                        ' phase currents add in the neutral; e.g. Z0 = 0.1j and Zt = 0.05 give
                        ' 0.15+0.1j.
                        result = Tuple.Create(Me.Item.Z0 + 3 * Me.Item.Zt, 1.0F)
                    Case PowerItemTypes.PowerMotor
                        result = Tuple.Create(Me.Item.Z0 + 3 * Me.Item.Zt, 1.0F)
                    Case PowerItemTypes.TransmisionLine
                        result = Tuple.Create(Me.Item.Z0, 1.0F)
                    Case PowerItemTypes.PowerTransformer
                        Select Case Me.Item.PowerCnnType1
                            Case PowerConnectionTypes.wye_gnd
                                Select Case Me.Item.PowerCnnType2
                                    Case PowerConnectionTypes.wye_gnd
                                        ' With both windings grounded, each neutral impedance
                                        ' counts three times; e.g. Z0 = 0.1j, Zt = 0.01 and Ztt =
                                        ' 0.02 give 0.09+0.1j.
                                        result = Tuple.Create(Me.Item.Z0 + 3 * (Me.Item.Zt + Me.Item.Ztt), 1.0F)
                                    Case PowerConnectionTypes.wye
                                        ' Any pairing that involves an ungrounded wye yields
                                        ' Nothing, as does every case under the wye first winding
                                        ' below.
                                        result = Nothing
                                    Case PowerConnectionTypes.delta
                                        ' Only the grounded first winding's Zt is tripled; the
                                        ' delta side adds no neutral term.
                                        result = Tuple.Create(Me.Item.Z0 + 3 * Me.Item.Zt, 1.0F)
                                End Select
                            Case PowerConnectionTypes.wye
                                Select Case Me.Item.PowerCnnType2
                                    Case PowerConnectionTypes.wye_gnd
                                        result = Nothing
                                    Case PowerConnectionTypes.wye
                                        result = Nothing
                                    Case PowerConnectionTypes.delta
                                        result = Nothing
                                End Select
                            Case PowerConnectionTypes.delta
                                Select Case Me.Item.PowerCnnType2
                                    Case PowerConnectionTypes.wye_gnd
                                        ' Mirrors wye_gnd/delta: only the second winding's Ztt is
                                        ' tripled.
                                        result = Tuple.Create(Me.Item.Z0 + 3 * Me.Item.Ztt, 1.0F)
                                    Case PowerConnectionTypes.wye
                                        ' Delta paired with wye or with delta also yields Nothing.
                                        result = Nothing
                                    Case PowerConnectionTypes.delta
                                        result = Nothing
                                End Select
                        End Select
                End Select
        End Select

        Return result
    End Function


    Public Function GetBranch_SecPositive() As Tuple(Of Complex32, Single)
        Return GetBranch(SecuenceTypes.Positive)
    End Function

    Public Function GetBranch_SecNegative() As Tuple(Of Complex32, Single)
        Return GetBranch(SecuenceTypes.Negative)
    End Function

    Public Function GetBranch_SecZero() As Tuple(Of Complex32, Single)
        Return GetBranch(SecuenceTypes.Zero)
    End Function

    Public Overrides Function ToString() As String
        Dim result As String = ""

        Select Case Me.Item.PowerItemType
            ' TRANSMISSION LINE
            Case PowerItemTypes.TransmisionLine
                ' The name is left out when it is Nothing, empty (VB string comparison treats
                ' these as equal) or "No Name". The space after the first placeholder is always
                ' written, so an unnamed line starts with a space. Nothing arguments render as
                ' empty text.
                result = String.Format("{0} {1}{2}{3}",
                                       If(Me.Name <> Nothing AndAlso Me.Name <> "No Name", Me.Name & ": ", ""),
                                       If(Me.Item.Z1 = Complex32.Zero, "", "Z+=" & Me.Item.Z1.ToString & " "),
                                       If(Me.Item.Z2 = Complex32.Zero, Nothing, "Z-=" & Me.Item.Z2.ToString & " "),
                                       If(Me.Item.Z0 = Complex32.Zero, Nothing, "Z0=" & Me.Item.Z0.ToString))
            ' TRANSFORMER
            Case PowerItemTypes.PowerTransformer
                ' For transformers, Z1 is labelled as Xcc.
                result = String.Format("{0}{1}{2}",
                                       If(Me.Item.Z1 = Complex32.Zero, "", "Xcc=" & Me.Item.Z1.ToString & " "),
                                       If(Me.Item.Zt = Complex32.Zero, "", "Zt= " & Me.Item.Zt.ToString & " "),
                                       If(Me.Item.Ztt = Complex32.Zero, Nothing, "Ztt= " & Me.Item.Ztt.ToString))
            ' GENERATOR
            Case PowerItemTypes.PowerGenerator
                result = String.Format("{0}{1}{2}",
                                       If(Me.Item.Z1 = Complex32.Zero, "", "Z+= " & Me.Item.Z1.ToString & " "),
                                       If(Me.Item.Z2 = Complex32.Zero, Nothing, "Z-= " & Me.Item.Z2.ToString & " "),
                                       If(Me.Item.Z0 = Complex32.Zero, Nothing, "Z0= " & Me.Item.Z0.ToString))
            ' SHUNT
            Case PowerItemTypes.Shunt
                ' Shunts show only Z1; motors and any other type leave result as an empty string.
                result = String.Format("{0}", If(Me.Item.Z1 = Complex32.Zero, "", "Z= " & Me.Item.Z1.ToString & " "))
        End Select

        Return result
    End Function

End Structure
