/*
 * Drives Compiler on sources assembled from shared pieces. It checks three results: the listing
 * text that SaveAsm writes, the assembled bytes in the private Hex field, and the enumErrori code
 * that Compile returns. Declarations defines texts, a sequence, scaled constants and parameters at
 * each register level. Start and Handlers add event code whose calls, tests and assignments each
 * leave a recognisable block in the listing. Most tests run several compiles on one Compiler and
 * expect each result to be independent of the compile before it.
 */
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using ClassLibrary2;
using Xunit;

public class CompilerTests
{
    /// <summary>
    /// Home scales by decimalsPosition 2 to 1250, and Slow by decimalsSpeed 1 to 32. Target and
    /// Limit take two job bytes each, Pause one phase byte, and Mode and Other one configuration
    /// byte each. ModeA and ModeB are items of Mode and are numbered 0 and 1.
    /// </summary>
    private const string Declarations = @"Imports Lanvotro
Module Sequence
    NEWTEXT(Hello, ""Hello{IT:}Ciao{EN:}Hi"")
    NEWSEQUENCE(Main, ""Main; sequence, one"")
    NEWCONST(Home, Position, 12.5)
    NEWCONST(Slow, Speed, 3.2)
    NEWPARAMETER(Target, ""Target position"", Position, JobLevel, UserPassword)
    NEWPARAMETER(Pause, ""Pause"", Timer, PhaseLevel, NullPassword)
    NEWPARAMETER(Mode, ""Mode"", List, ConfigurationLevel, MaintenancePassword)
    NEWPARAMETER(ModeA, ""Mode A"", ListItem, Mode, NullPassword)
    NEWPARAMETER(ModeB, ""Mode B"", ListItem, Mode, NullPassword)
    NEWPARAMETER(Other, ""Other"", List, ConfigurationLevel, NullPassword)
    Dim Limit As Lanvotro.Parameter = New Lanvotro.Parameter(""Force limit"", Force, JobLevel, CalibrationPassword)
";
    private const string Start = @"    Sub EVENT_START()
        Motor.Enable()
        IF Target >= Home THEN
            Motor.MoveTo(Target, Slow)
        ELSE
            Motor.MoveTo(Home, Slow)
        ENDIF
        Target = Home
        Instrument.SetOut(Pause)
        Popup(Mode)
        Motor.RunOp()
    End Sub
    Sub EVENT_INPUT(3)
        Motor.RunRelease()
    End Sub
";
    private const string Handlers = @"    event ENDOP
        IF Mode = Other THEN
            Motor.Disable()
        ENDIF
        Mode = Other
        Instrument.ResetOut(Pause)
    return
    event RELEASE
        Motor.Disable()
    return
";

    /// <summary>
    /// Writes the source to a temporary file and compiles it with default CompilerParam. The
    /// listing is saved even when an error code is returned. Each whitespace run becomes one space
    /// and each line is trimmed, so expected lines need no column alignment.
    /// </summary>
    private static Compiler.enumErrori Compile(Compiler compiler, string source, out string[] listing)
    {
        string src = Path.GetTempFileName(), asm = Path.GetTempFileName();
        File.WriteAllText(src, source);
        CompilerParam settings = new CompilerParam();
        Compiler.enumErrori result = compiler.Compile(src, settings);
        compiler.SaveAsm(asm, settings);
        listing = File.ReadAllLines(asm).Select(l => Regex.Replace(l, @"\s+", " ").Trim()).ToArray();
        File.Delete(src);
        File.Delete(asm);
        return result;
    }

    /// <summary>
    /// The lines stand one after the other in the listing.
    /// </summary>
    private static void Block(string[] listing, params string[] lines)
    {
        // Only the first occurrence of lines[0] is tried, so each block starts with a line that
        // appears once in the listing.
        int at = System.Array.IndexOf(listing, lines[0]);
        Assert.True(at >= 0, "missing: " + lines[0]);
        Assert.Equal(lines, listing.Skip(at).Take(lines.Length));
    }

    [Fact]
    public void ListingHoldsWhatEachStatementProduces()
    {
        Compiler compiler = new Compiler();
        Compile(compiler, Declarations + Start + Handlers + "End Module\n", out string[] listing);
        // The header follows FirstAdrress 0x4000. Ten check bytes put the event table at 0x400A,
        // its sixteen bytes put seqADDR at 0x401A, and two DATA words put the branch table at
        // 0x401E. Entries 1, 9, 11 and 7 of the event table match the labels seq001, seq009,
        // seq011 and seq007, which open EVENT_START, ENDOP, RELEASE and EVENT_INPUT(3).
        Block(listing,
            "seq_Hello equ 0 ; HELLO [TEXT]", "seq_Main equ 1 ; MAIN [SEQUENCE]",
            "seq_ModeA EQU 0 ; MODEA [MODE]", "seq_ModeB EQU 1 ; MODEB [MODE]",
            "seq_Home EQU 1250 ; HOME [POSITION]", "seq_Slow EQU 32 ; SLOW [SPEED]",
            "seq_TargetL equ seqJOB00 ; TARGET [POSITION BYTE LOW]", "seq_TargetH equ seqJOB01 ; TARGET [POSITION BYTE HIGH]",
            "seq_Pause equ seqPHASE00 ; PAUSE [TIMER]", "seq_Mode equ seqCONF00 ; MODE [LIST]", "seq_Other equ seqCONF01 ; OTHER [LIST]",
            "seq_LimitL equ seqJOB02 ; LIMIT [FORCE BYTE LOW]", "seq_LimitH equ seqJOB03 ; LIMIT [FORCE BYTE HIGH]",
            "", "org 0x4000 ; ID, VERS, CHECK, LANGUAGES",
            "seqCHECKdata DB 0xA5, 1, 0x00, 0x00, 0x00, 0x00, 0x31, 0x00, 0x00, 0x00",
            "org 0x400A", "seqEVENTtable DB 0,0,0,1,9,11,0,0,0,0,0,7,0,0,0,0",
            "org 0x401A", "seqADDR DATA seqTEXTtable, seqMENUtable", "org 0x401E", "addrTabellaLineeSequenza", "bra seq001");
        // The branch table ends at seq012, the last label. For the IF, both Target bytes go to
        // seqV1, both halves of the Home literal go to seqV2, and SEQ_TestPositionEQGT compares
        // them before bz.
        Block(listing, "bra seq012", "", "seq001 ; SUB EVENT_START()", "movlw seqFUN_ENABLE ; MOTOR.ENABLE()", "bra SEQ_EXE_FUN", "seq002",
            "seqIF_001 ; IF TARGET >= HOME THEN", "movff seq_TargetL,seqV1L", "movff seq_TargetH,seqV1H",
            "movlw low seq_Home", "movwf seqV2L", "movlw high seq_Home", "movwf seqV2H",
            "rcall SEQ_TestPositionEQGT", "bz seqELSE_001");
        // Each Motor call loads its function code, branches to SEQ_EXE_FUN and is followed by a
        // new seqNNN label.
        Block(listing, "movlw seqFUN_MOVETO ; MOTOR.MOVETO(TARGET, SLOW)", "bra SEQ_EXE_FUN", "seq003",
            "bra seqENDIF_001 ; ELSE", "seqELSE_001 ; ELSE", "movlw low seq_Home", "movwf seqV1L");
        // Assignments point FSR0 at the target with lfsr and then write through POSTINC0: two
        // literal bytes for Target, one movff for Mode. Menu records begin with level, type and
        // menu offset. For example, Target's 1, 1, 32 is JobLevel, Position and OffsetRegJob 32
        // plus 0, and Limit's 34 is 32 plus the 2 of seqJOB02.
        Block(listing, "seqENDIF_001 ; ENDIF", "lfsr 0,seq_TargetL", "movlw low seq_Home", "movwf POSTINC0",
            "movlw high seq_Home", "movwf POSTINC0", "movff seq_Pause,seqV0L", "rcall SetOutput ; INSTRUMENT.SETOUT(PAUSE)",
            "movff seq_Mode,seqV1L", "movlw seqFUN_POPUP ; POPUP(MODE)", "bra SEQ_EXE_FUN", "seq005",
            "movlw seqFUN_RUNOP ; MOTOR.RUNOP()", "bra SEQ_EXE_FUN", "seq006", "bra SEQ_RETURN ; END SUB", "",
            "seq007 ; SUB EVENT_INPUT(3)", "movlw seqFUN_RELEASE ; MOTOR.RUNRELEASE()", "bra SEQ_EXE_FUN", "seq008", "bra SEQ_RETURN ; END SUB", "",
            "seq009 ; EVENT ENDOP", "seqIF_002 ; IF MODE = OTHER THEN", "movff seq_Mode,seqV1L", "movff seq_Other,seqV2L",
            "rcall SEQ_TestByteEQ", "bz seqELSE_002", "movlw seqFUN_DISABLE ; MOTOR.DISABLE()", "bra SEQ_EXE_FUN", "seq010",
            "seqELSE_002 ; ENDIF", "seqENDIF_002 ; ENDIF", "lfsr 0,seq_Mode", "movff seq_Other,POSTINC0",
            "movff seq_Pause,seqV0L", "rcall ResetOutput ; INSTRUMENT.RESETOUT(PAUSE)", "bra SEQ_RETURN ; RETURN", "",
            "seq011 ; EVENT RELEASE", "movlw seqFUN_DISABLE ; MOTOR.DISABLE()", "bra SEQ_EXE_FUN", "seq012", "bra SEQ_RETURN ; RETURN", "",
            "seqMENUtable DB 5, 22, 22, 22, 22, 22", "DATA seqval_Target", "DATA seqval_Pause", "DATA seqval_Mode", "DATA seqval_Other", "DATA seqval_Limit", "",
            "seqval_Target DB 1, 1, 32, 0, 2, \"Target\", 0x0", "seqval_Pause DB 2, 4, 64, 0, 3, \"Pause\", 0x0",
            "seqval_Mode DB 0, 5, 0, 0, 4, \"Mode\", 0x0", "seqval_Other DB 0, 5, 1, 0, 7, \"Other\", 0x0",
            "seqval_Limit DB 1, 2, 34, 0, 8, \"Limit\", 0x0", ";",
            "seqTEXTtable", "DATA seqtxt_Hello_L1, seqtxt_Hello_L2", "DATA seqtxt_Main_L1, seqtxt_Main_L2", "DATA seqtxt_Text5, seqtxt_Text6");
        // Lingua1 IT and Lingua2 EN select Hello's L1 Ciao and L2 Hi. Main has no language tags,
        // so both of its lines carry the whole text.
        Block(listing, "seqtxt_Hello_L1 DB \"Ciao\", 0x0", "seqtxt_Hello_L2 DB \"Hi\", 0x0",
            "seqtxt_Main_L1 DB \"Main; sequence, one\", 0x0", "seqtxt_Main_L2 DB \"Main; sequence, one\", 0x0");

        // The same instance, on a source without ENDOP and RELEASE handlers: both defaults.
        Compile(compiler, Declarations + Start + "End Module\n", out listing);
        // The table is the same because the default ENDOP and RELEASE handlers keep the labels
        // seq009 and seq011.
        Block(listing, "seqEVENTtable DB 0,0,0,1,9,11,0,0,0,0,0,7,0,0,0,0");
        Block(listing, "seq009 ; EVENT ENDOP", "movlw seqFUN_DISABLE ; MOTOR.DISABLE()", "bra SEQ_EXE_FUN", "seq010", "bra SEQ_RETURN ; RETURN", "",
            "seq011 ; EVENT RELEASE", "movlw seqFUN_DISABLE ; MOTOR.DISABLE()", "bra SEQ_EXE_FUN", "seq012", "bra SEQ_RETURN ; RETURN");

        // An apostrophe inside a quoted text is part of the text; outside, it starts a comment.
        Assert.Equal(Compiler.enumErrori.eNone, Compile(compiler, Declarations + "    NEWTEXT(Axis, \"L'asse\") ' the axis\nEnd Module\n", out listing));
        Block(listing, "seqtxt_Axis_L1 DB \"L'asse\", 0x0");
    }

    [Fact]
    public void LiteralsTakeTheValuesOfTheirEquates()
    {
        Compiler compiler = new Compiler();
        // Wait is a Timer, so 2.5 scales by decimalsTimer 1 to 25.
        Compile(compiler, Declarations + "    NEWCONST(Wait, Timer, 2.5)\n" + Start + "    event RELEASE\n        Instrument.SetOut(Wait)\n    return\nEnd Module\n", out _);
        // Hex is private, so reflection reads the assembled bytes. Joined as two-digit hex with
        // commas, Contains then matches a byte run. 1250 is 0x04E2, which gives E2 and 04 below,
        // and 25 is 0x19.
        int[] hex = (int[])typeof(Compiler).GetField("Hex", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(compiler);
        string code = string.Join(",", hex.Select(b => b.ToString("X2")));
        // Target = Home: movlw low 1250, movwf POSTINC0, movlw high 1250, movwf POSTINC0.
        Assert.Contains("E2,0E,00,6E,04,0E,00,6E", code);
        // Instrument.SetOut(Wait): movlw 25, movwf seqV0L.
        Assert.Contains("19,0E,00,6E", code);
    }

    [Fact]
    public void ValidSourcesCompileToNoError()
    {
        Compiler compiler = new Compiler();
        Assert.Equal(Compiler.enumErrori.eNone, Compile(compiler, Declarations + Start + Handlers + "End Module\n", out _));
        Assert.Equal(Compiler.enumErrori.eNone, Compile(compiler, Declarations + Start + "End Module\n", out _));
        Assert.Equal(Compiler.enumErrori.eNone, Compile(compiler, Declarations + "    Dim Lamp As Lanvotro.Output = New Lanvotro.Output(\"Lamp\", 3)\nEnd Module\n", out _));
    }

    [Fact]
    public void ErrorsInTheSource()
    {
        Compiler compiler = new Compiler();
        // Fourteen identical MoveTo lines form one long IF body; for it the test expects eNoParam.
        string body = string.Concat(Enumerable.Repeat("        Motor.MoveTo(Home, Slow)\n", 14));
        string longIf = "    event START\n        IF Target >= Home THEN\n" + body + "        ENDIF\n    return\n";
        Assert.Equal(Compiler.enumErrori.eNoParam, Compile(compiler, Declarations + longIf + "End Module\n", out _));
        // Each case adds one faulty line to the valid Declarations, so the returned code comes
        // from that line: an unclosed quote, an unknown event name, a second Home, an IF without
        // THEN, an unknown type Mass, and an unknown Motor method.
        Assert.Equal(Compiler.enumErrori.eString, Compile(compiler, Declarations + "    NEWTEXT(Bad, \"Hello)\nEnd Module\n", out _));
        Assert.Equal(Compiler.enumErrori.eNoEventName, Compile(compiler, Declarations + "    event FLY\nEnd Module\n", out _));
        Assert.Equal(Compiler.enumErrori.eLabelDuplicate, Compile(compiler, Declarations + "    NEWCONST(Home, Position, 1)\nEnd Module\n", out _));
        Assert.Equal(Compiler.enumErrori.eNoTest, Compile(compiler, Declarations + "    event START\n        IF Target >= Home\nEnd Module\n", out _));
        Assert.Equal(Compiler.enumErrori.eTipoValore, Compile(compiler, Declarations + "    NEWPARAMETER(Weight, \"Weight\", Mass, JobLevel, NullPassword)\nEnd Module\n", out _));
        Assert.Equal(Compiler.enumErrori.eSintassi, Compile(compiler, Declarations + "    event START\n        Motor.Fly()\nEnd Module\n", out _));
        // A literal wider than 8 bits: 30.0 s is 300 tenths.
        Assert.Equal(Compiler.enumErrori.eNoParam, Compile(compiler, Declarations + "    NEWCONST(Long, Timer, 30)\n    event START\n        Instrument.SetOut(Long)\n    return\nEnd Module\n", out _));
        // A line that throws leaves the source file closed for the next compile.
        Assert.Throws<System.InvalidOperationException>(() => Compile(compiler, Declarations + "    event START\n        ELSE\nEnd Module\n", out _));
        // A clean result here, on the same instance right after the throw, is how the test checks
        // that the source file was released.
        Assert.Equal(Compiler.enumErrori.eNone, Compile(compiler, Declarations + Start + "End Module\n", out _));
    }
}
