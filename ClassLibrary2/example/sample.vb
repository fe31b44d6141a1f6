Imports Lanvotro
Module Sequence
    NEWTEXT(Hello, "Hello{IT:}Ciao{EN:}Hi")
    NEWSEQUENCE(Main, "Main sequence")
    NEWCONST(Home, Position, 12.5)
    NEWCONST(Slow, Speed, 3.2)
    NEWPARAMETER(Target, "Target position", Position, JobLevel, UserPassword)
    NEWPARAMETER(Pause, "Pause", Timer, PhaseLevel, NullPassword)
    NEWPARAMETER(Mode, "Mode", List, ConfigurationLevel, MaintenancePassword)
    NEWPARAMETER(ModeA, "Mode A", ListItem, Mode, NullPassword)
    NEWPARAMETER(ModeB, "Mode B", ListItem, Mode, NullPassword)
    Dim Limit As Lanvotro.Parameter = New Lanvotro.Parameter("Force limit", Force, JobLevel, CalibrationPassword)
    Sub EVENT_START()
        Motor.Enable()
        ' A Target below Home is not followed: the motor goes to Home instead, and both moves use
        ' the Slow speed.
        IF Target >= Home THEN
            Motor.MoveTo(Target, Slow)
        ELSE
            Motor.MoveTo(Home, Slow)
        ENDIF
        ' Target is set back to Home after the move, so a later start with no new Target moves to
        ' Home.
        Target = Home
        Instrument.SetOut(Pause)
        Popup(Mode)
        Motor.RunOp()
    End Sub
    Sub EVENT_INPUT(3)
        Motor.RunRelease()
    End Sub
End Module
