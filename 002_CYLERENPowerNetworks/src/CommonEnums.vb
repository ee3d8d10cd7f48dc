''' <summary>
''' Plain enumerations shared across the power network code: fault kinds, winding connections,
''' network element kinds and symmetrical-component sequences.
''' </summary>
Public Enum FaultTypes
    TriPhase = 1
    PhaseGND = 2
    PhasePhase = 3
    PhasePhaseGND = 4
End Enum
Public Enum PowerConnectionTypes
    none = 0
    delta = 1
    wye = 2
    wye_gnd = 3
End Enum
Public Enum PowerItemTypes
    PowerGenerator = 1
    PowerTransformer = 2
    TransmisionLine = 3
    PowerMotor = 4
    Shunt = 5
    Node = 6
End Enum
Public Enum SecuenceTypes
    Positive = 1
    Negative = 2
    ''' <summary>
    ''' Zero is 0, so an unassigned SecuenceTypes variable defaults to Zero, not Positive.
    ''' </summary>
    Zero = 0
End Enum
