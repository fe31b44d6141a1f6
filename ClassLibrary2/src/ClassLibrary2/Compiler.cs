/*
 * Compiles a line-based sequence program into an assembler listing and a byte image for a
 * controller whose instruction set CodiceBinarioIstruzione encodes. Compile resets all state,
 * seeds Valori with built-in symbols, and passes each source line through EstraiStringhe and
 * CompileInstruction. EstraiStringhe moves quoted texts into TextList. CompileInstruction records
 * declarations in Valori and appends code to asmCode. CompletaAsm then adds tables, equates and a
 * header to the listing, and CreateHex reads it twice: once to give each label its byte position,
 * once to encode into Hex. Any step can set the shared Errore, which Compile returns.
 */
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Globalization;
using System.Collections;

namespace ClassLibrary2
{
    /// <summary>
    /// All state of a compile lives in fields, so one instance serves one compile at a time.
    /// Compile clears that state at its start, so the same instance can compile several sources in
    /// turn. SaveAsm writes whatever the last Compile left in the listing.
    /// </summary>
    public class Compiler
    {
        /// <summary>
        /// How a value is defined decides what CompletaAsm emits for it. dtCOSTANTE values get EQU
        /// lines. dtVARIABILE values get a register offset, a menu record and EQU lines for their
        /// register names. dtTEMPCONST and dtSYSTEM entries get nothing. TryGetConst turns a name
        /// into a number only for the two constant kinds.
        /// </summary>
        private enum enumDefineType
        {
            dtCOSTANTE,
            dtTEMPCONST,
            dtVARIABILE,
            dtSYSTEM
        }
        /// <summary>
        /// One symbol of the program, kept in Valori and found by UserName without regard to case.
        /// RegName is the symbol the listing uses, except for a ListItem, where it holds the name
        /// of its list. nText is a text pair index, so the pair sits at TextList positions 2·nText
        /// and 2·nText + 1.
        /// </summary>
        private struct DatiValue
        {
            public string UserName;
            public string RegName;
            public enumDefineType Define;
            public int nText;
            /// <summary>
            /// For constants, the number as written in the source; CompletaAsm scales it by the
            /// type's decimals only when it writes the EQU. Labels added by CreateHex store their
            /// byte position in Hex here.
            /// </summary>
            public float Value;
            public Lanvotro.ValueLevel Famiglia;
            public Lanvotro.Password Password;
            /// <summary>
            /// Copied into each variable's menu record. The built-in Motor.Position entry instead
            /// stores the Valori index of Motor.PositionSign here.
            /// </summary>
            public int FlagBit;
            public Lanvotro.ValueType Type;
            /// <summary>
            /// Byte position inside the value's register family, given to variables by CompletaAsm
            /// through RegOffset and used by RegName and TrueOffset.
            /// </summary>
            public int Offset;

            /// <summary>
            /// Both constant kinds count, so labels, literals entered by TrovaIndice and user
            /// constants all resolve in TryGetConst, while variables and system entries do not.
            /// </summary>
            public bool IsCostante
            {
                get
                {
                    return ((Define == enumDefineType.dtCOSTANTE) || (Define == enumDefineType.dtTEMPCONST));
                }
            }

        }
        /// <summary>
        /// A compile keeps one error code in Errore. Each assignment replaces the one before, so
        /// the code Compile returns is the last one set, not necessarily the first problem met.
        /// </summary>
        public enum enumErrori
        {
            eNone,
            eString,
            eTipoValore,
            eNoTest,
            eNoEventName,
            eLabelDuplicate,
            eNoParam,
            eSintassi,
            eCompiler
        }

        /// <summary>
        /// CompileLine stops compiling source lines once this leaves eNone, but CompletaAsm and
        /// CreateHex still run and can change it.
        /// </summary>
        private enumErrori Errore = enumErrori.eNone;

        /// <summary>
        /// The symbol table. It holds the built-ins first, then declarations in source order and
        /// temporary constants for literals as they are met. After the first CreateHex pass it also
        /// holds one entry per listing label. Lookups return the first match, so order decides
        /// which of two equal names wins.
        /// </summary>
        private List<DatiValue> Valori = new List<DatiValue>();
        private CompilerParam settings;
        /// <summary>
        /// Line number of each event handler's seqNNN label. 0 means the event has no handler,
        /// because line numbers start at 1. LineaJumpEventoInput has eight slots, created by
        /// Compile, one per input event number.
        /// </summary>
        private struct DatiJump
        {
            public int LineaJumpEventoStart;
            public int LineaJumpEventoGoRest;
            public int LineaJumpEventoIdle;
            public int LineaJumpEventoRelease;
            public int LineaJumpEventoEndOp;
            public int LineaJumpEventoNews;
            public int LineaJumpEventoInit;
            public int[] LineaJumpEventoInput;

        }
        private DatiJump tabJump;
        /// <summary>
        /// Number of the last seqNNN label issued. Each event header and each call of a motor or
        /// popup function takes the next one. CompletaAsm emits one bra per number from 1 up to
        /// this value.
        /// </summary>
        private int numLinea;
        /// <summary>
        /// Counter that numbers IF blocks from 1, giving each block its own seqIF_, seqELSE_ and
        /// seqENDIF_ labels even when blocks nest.
        /// </summary>
        private int totTest;
        /// <summary>
        /// Indent depth of the source text echoed in listing comments; Tabula adds four spaces per
        /// level. Event headers and IF raise it; ENDIF, END SUB and RETURN lower it, and ELSE
        /// lowers and raises it again.
        /// </summary>
        private int level;
        /// <summary>
        /// One language version of one source text; Name becomes part of the seqtxt_ label and Text
        /// keeps its surrounding quotes.
        /// </summary>
        private struct DatiText
        {
            public string Name;
            public string Text;
        }
        /// <summary>
        /// Entry 2k is text k in Lingua1 and entry 2k + 1 the same text in Lingua2. CambiaNomeTesto
        /// and the DATA lines of seqTEXTtable rely on that pairing.
        /// </summary>
        private List<DatiText> TextList = new List<DatiText>();
        /// <summary>
        /// An open IF block: its number, and whether an ELSE has been seen. ENDIF needs the second
        /// to know whether it must still place the seqELSE_ label.
        /// </summary>
        private struct DatiTest
        {
            public bool ConElse;
            public int Indice;
        }
        /// <summary>
        /// Holds settings.FirstAdrress while lines are compiled, and CompletaAsm places the header
        /// from it. CreateHex then resets it to 0 and uses it as the write position in Hex.
        /// </summary>
        private int Address;


        /// <summary>
        /// The listing, one entry per line. CompileInstruction appends program code. CompletaAsm
        /// appends the menu and text tables and inserts equates and the header at the top.
        /// CreateHex reads the listing back.
        /// </summary>
        private List<string> asmCode = new List<string>();
        /// <summary>
        /// Stack of open IF blocks; ELSE and ENDIF work on the innermost. Because DatiTest is a
        /// struct, ELSE must push back its changed copy for ENDIF to see ConElse.
        /// </summary>
        private Stack<DatiTest> TestList = new Stack<DatiTest>();

        /// <summary>
        /// The byte image, 1024 slots each holding one byte value, filled by CreateHex from
        /// position 0.
        /// </summary>
        int[] Hex = new int[1024];
        /// <summary>
        /// Prefix that turns a user name into its listing symbol, so a parameter Speed becomes
        /// seq_Speed.
        /// </summary>
        string valPrefix = "seq_";
        /// <summary>
        /// Tab stop width in columns used when aligning listing text.
        /// </summary>
        int tabSize = 4;

        /// <summary>
        /// Next free byte offset in each register family. RegOffset hands offsets out in
        /// declaration order, and CompletaAsm resets all five before doing so.
        /// </summary>
        private int regJob = 0;
        private int regPhase = 0;
        private int regConf = 0;
        private int regMeasure = 0;
        private int regExtern = 0;

        /// <summary>
        /// The order of steps matters. Built-in symbols must exist before any line is compiled. The
        /// default handlers come after the last source line. CompletaAsm needs every declaration
        /// and the final line count, and CreateHex needs the finished listing.
        /// </summary>
        public enumErrori Compile(string SourceFile, CompilerParam Parameters)
        {
            // settings is read throughout, by AggiungiTesti, RegOffset, TrueOffset and CompletaAsm
            // among others, so it is set before anything else.
            settings = Parameters;
            Errore = enumErrori.eNone;
            string prog;
            numLinea = 0;
            totTest = 0;
            level = 0;
            // Address holds the header's base until CreateHex takes it over as its write position.
            Address = settings.FirstAdrress;
            tabJump.LineaJumpEventoIdle = 0;
            tabJump.LineaJumpEventoStart = 0;
            tabJump.LineaJumpEventoGoRest = 0;
            tabJump.LineaJumpEventoNews = 0;
            tabJump.LineaJumpEventoInit = 0;
            tabJump.LineaJumpEventoRelease = 0;
            tabJump.LineaJumpEventoEndOp = 0;
            // A new array per compile clears the input handler numbers of any earlier compile.
            tabJump.LineaJumpEventoInput = new int[8];

            Valori.Clear();
            TextList.Clear();
            asmCode.Clear();
            TestList.Clear();

            DatiValue v;
            // funzioni standard
            v = new DatiValue();
            // Built-in symbols are entered first. A user declaration with one of these names then
            // reports eLabelDuplicate, and lookups find these entries before any later ones.
            v.UserName = "Motor.RestPosition";
            v.RegName = "QAttesa";
            v.Offset = 2026; // 0x07EA
            v.Type = Lanvotro.ValueType.Position;
            v.Define = enumDefineType.dtSYSTEM;

            Valori.Add(v);
            v = new DatiValue();
            v.UserName = "Motor.PositionSign";
            v.RegName = "flagTrasd,fTqAttualeNeg";
            v.Offset = 703; // 0x02bf
            v.FlagBit = 3;
            v.Type = Lanvotro.ValueType.Option;
            v.Define = enumDefineType.dtSYSTEM;

            Valori.Add(v);
            v = new DatiValue();
            v.UserName = "Motor.Position";
            v.RegName = "quotaAttuale;flagTrasd,fTqAttualeNeg";
            v.Offset = 743; // 0x02e7
            v.Type = Lanvotro.ValueType.tSIGNED;
            // Stores the Valori index of Motor.PositionSign, which is 1 here because that entry
            // was added second.
            v.FlagBit = TrovaIndiceValore("Motor.PositionSign");
            v.Define = enumDefineType.dtSYSTEM;

            Valori.Add(v);
            v = new DatiValue();
            // Targets of the generated branches, placed at FirstAdrressSub and every two bytes
            // after it. Being dtTEMPCONST, they resolve in TryGetConst, so bra SEQ_RETURN is
            // encoded from FirstAdrressSub + 4.
            v.UserName = "SEQ_EXE_FUN";
            v.Value = settings.FirstAdrressSub;
            v.Define = enumDefineType.dtTEMPCONST;
            v.Type = Lanvotro.ValueType.Int;

            Valori.Add(v);

            v = new DatiValue();
            v.UserName = "SEQ_CALL";
            v.Value = settings.FirstAdrressSub + 2;
            v.Define = enumDefineType.dtTEMPCONST;
            v.Type = Lanvotro.ValueType.Int;

            Valori.Add(v);

            v = new DatiValue();
            v.UserName = "SEQ_RETURN";
            v.Value = settings.FirstAdrressSub + 4;
            v.Define = enumDefineType.dtTEMPCONST;
            v.Type = Lanvotro.ValueType.Int;

            Valori.Add(v);

            v = new DatiValue();
            v.UserName = "SEQ_TestValueEQ";
            v.Value = settings.FirstAdrressSub + 6;
            v.Define = enumDefineType.dtTEMPCONST;
            v.Type = Lanvotro.ValueType.Int;

            Valori.Add(v);

            v = new DatiValue();
            v.UserName = "SEQ_TestByteEQ";
            v.Value = settings.FirstAdrressSub + 8;
            v.Define = enumDefineType.dtTEMPCONST;
            v.Type = Lanvotro.ValueType.Int;

            Valori.Add(v);
            // Hex is cleared here and not between the two CreateHex passes; both passes write the
            // same positions from 0.
            for (int i = 0; i < Hex.GetLength(0); i++) Hex[i] = 0;

            // lettura programma
            FileSystem.FileOpen(1, SourceFile, OpenMode.Input);
            try
            {
                // The source is read through file number 1 of the Visual Basic file functions, one
                // line per call, and each line is compiled at once. Line numbers and labels
                // therefore follow source order.
                while (!FileSystem.EOF(1))
                {
                    prog = FileSystem.LineInput(1);
                    CompileLine(prog);
                }
            }
            finally
            {
                // A line that throws still leaves file number 1 free for the next compile.
                FileSystem.FileClose(1);
            }
            // Line numbers start at 1, so 0 means the source gave no ENDOP handler. A default one
            // that disables the motor and returns is then compiled through the same path as source
            // lines. If an error is already set, CompileLine skips these lines too.
            if (tabJump.LineaJumpEventoEndOp == 0)
            {
                CompileLine("event ENDOP");
                CompileLine("Motor.Disable()");
                CompileLine("return");
            }
            // RELEASE gets the same default; when both defaults are added, the RELEASE handler
            // follows the ENDOP one and takes the higher line number.
            if (tabJump.LineaJumpEventoRelease == 0)
            {
                CompileLine("event RELEASE");
                CompileLine("Motor.Disable()");
                CompileLine("return");
            }

            // CompletaAsm needs the final numLinea and every declaration, so it runs after the
            // default handlers.
            CompletaAsm();

            // The first pass records each label's byte position in Valori and writes placeholder
            // bytes. The second encodes with those positions, which lets code refer to a label
            // further down the listing.
            CreateHex(true);
            CreateHex(false);

            return Errore;
        }
        /// <summary>
        /// Writes the listing of the last Compile through file number 1, one PrintLine per entry,
        /// so Compile must run first. An empty listing gives an empty file. It returns true once
        /// the file is closed.
        /// </summary>
        public bool SaveAsm(string AsmFile, CompilerParam Parameters)
        {
            FileSystem.FileOpen(1, AsmFile, OpenMode.Output);

            String Linea;

            for (int i = 0; i < asmCode.Count(); i++)
            {
                Linea = asmCode[i];
                FileSystem.PrintLine(1, Linea);
            }

            FileSystem.FileClose(1);
            return true;
        }

        /// <summary>
        /// Both stages share Errore. A broken string stops the line before it is parsed, and once
        /// any error is set no later line is compiled.
        /// </summary>
        private void CompileLine(string ProgramLine)
        {
            string Instr;

            Instr = EstraiStringhe(ProgramLine);

            if (Errore == enumErrori.eNone)
            {
                CompileInstruction(Instr);
            }
        }
        /// <summary>
        /// Prepares one source line. It drops leading '?' characters, cuts the line at the first
        /// apostrophe outside quotes, turns tabs into spaces, and replaces each quoted text with a
        /// number pointing into TextList. The first text of a compile becomes "1" and the second
        /// "3": each text adds two entries and the number is the index of the second one, so
        /// (n - 1) / 2 is the pair index.
        /// </summary>
        private string EstraiStringhe(string Linea)
        {
            int i, x1, x2;
            string Istr = Linea;
            string S;
            byte[] Codice = Encoding.ASCII.GetBytes(Linea);

            // Leading ? characters are dropped before anything else, so a line of nothing but ?
            // becomes empty.
            for (i = 0; i < Codice.Count(); i++)
            {
                if ((char)Codice[i] != '?') break;
            }
            if (i > 0) Istr = Istr.Substring(i);
            // An apostrophe starts a comment that runs to the end of the line; a = b 'set a
            // becomes a = b with a trailing space.
            i = Istr.IndexOf("'");
            // An apostrophe after an odd number of quotes lies inside a text.
            while ((i >= 0) && (Istr.Substring(0, i).Count(c => c == '"') % 2 == 1)) i = Istr.IndexOf("'", i + 1);
            if (i >= 0) Istr = Istr.Substring(0, i);
            // Tabs become spaces so that the later split on spaces sees them as separators.
            Istr = Istr.Replace('\t', ' ');

            while (true)
            {
                // Each pass handles the first remaining quote. The text is replaced by a number
                // with no quotes, so the loop ends when no quote is left, or on an error.
                x1 = Istr.IndexOf("\"");
                if (x1 < 0)
                {
                    break;
                }
                // A doubled quote stands for a quote inside the text and does not close it. The
                // inner loop moves past each doubled pair and stops at a single quote that comes
                // before the next pair. When no quote is left at all, the text is unterminated and
                // eString is set.
                i = Istr.IndexOf("\"\"", x1);
                if (i >= 0)
                {
                    while (true)
                    {
                        x2 = Istr.IndexOf("\"", i + 2);
                        if (x2 >= 0)
                        {
                            i = Istr.IndexOf("\"\"", i + 2);
                            if ((i < 0) || (x2 < i))
                            {
                                break;
                            }
                        }
                        else
                        {
                            Errore = enumErrori.eString;
                            break;
                        }
                    }
                }
                else
                {
                    // With no doubled quote, the next quote closes the text; a missing one sets
                    // eString.
                    x2 = Istr.IndexOf("\"", x1 + 1);
                    if (x2 < 0) Errore = enumErrori.eString;
                }
                if (Errore == enumErrori.eString)
                {
                    break;
                }

                // S keeps any doubled quotes; SistemaTesto turns them into \" when the text table
                // is written.
                S = Istr.Substring(x1 + 1, x2 - x1 - 1);
                AggiungiTesti(S);
                // For example Popup("Hi") as the first text of a compile becomes Popup(1), and
                // handlers read the pair index back as (1 - 1) / 2 = 0.
                Istr = Istr.Substring(0, x1) + (TextList.Count - 1).ToString() + Istr.Substring(x2 + 1);
            }
            return Istr;
        }
        /// <summary>
        /// Splits one quoted text into the two configured languages and always appends exactly two
        /// TextList entries, Lingua1 first, then Lingua2. Markers have the form {IT:}, five
        /// characters, hence the + 5.
        /// </summary>
        private void AggiungiTesti(string Testo)
        {
            DatiText Dati;
            int x1, x2;
            string testoLingua1 = "";
            string testoLingua2 = "";

            // The earliest marker of any language ends the untagged prefix. With no marker, the
            // whole text serves both languages. With a first marker after position 0, the prefix
            // is the default for both. With a marker at position 0, both start empty.
            x1 = indexLingua(0, Testo);
            if (x1 < 0)
            {
                testoLingua1 = Testo;
                testoLingua2 = Testo;
            }
            else if (x1 > 0)
            {
                testoLingua1 = Testo.Substring(0, x1);
                testoLingua2 = Testo.Substring(0, x1);
            }

            // Each configured language's section runs from just past its marker to the next marker
            // of any language, or to the end. For Hi{IT:}Ciao{EN:}Hello with Lingua1 IT and
            // Lingua2 FR, the IT marker at 2 gives Substring(7, 4) = Ciao, while FR has no marker
            // and keeps Hi.
            x1 = indexLingua(0, Testo, settings.Lingua1);
            if (x1 >= 0)
            {
                x2 = indexLingua(x1 + 5, Testo);
                if (x2 < 0)
                {
                    testoLingua1 = Testo.Substring(x1 + 5);
                }
                else
                {
                    testoLingua1 = Testo.Substring(x1 + 5, x2 - (x1 + 5));
                }
            }

            x1 = indexLingua(0, Testo, settings.Lingua2);
            if (x1 >= 0)
            {
                x2 = indexLingua(x1 + 5, Testo);
                if (x2 < 0)
                {
                    testoLingua2 = Testo.Substring(x1 + 5);
                }
                else
                {
                    testoLingua2 = Testo.Substring(x1 + 5, x2 - (x1 + 5));
                }
            }

            // An empty version takes the other one, so a text with a section for only one language
            // still fills both entries.
            if (testoLingua1 == "")
            {
                testoLingua1 = testoLingua2;
            }
            if (testoLingua2 == "")
            {
                testoLingua2 = testoLingua1;
            }

            // Default names Text1, Text2, Text3 and so on follow the list count. NEWSEQUENCE and
            // NEWTEXT rename a pair with CambiaNomeTesto.
            Dati.Name = "Text" + (TextList.Count() + 1).ToString();
            Dati.Text = "\"" + testoLingua1 + "\"";

            TextList.Add(Dati);
            Dati.Name = "Text" + (TextList.Count() + 1).ToString();
            Dati.Text = "\"" + testoLingua2 + "\"";

            TextList.Add(Dati);
        }

        /// <summary>
        /// Parses one prepared line and acts on its first word, without regard to case.
        /// Declarations add to Valori, and event headers and control words add labels and branches.
        /// Function calls load parameters and emit a call. A line of three or more words whose
        /// second word is = is an assignment. Errors are reported through Errore alone.
        /// </summary>
        private void CompileInstruction(string ProgramLine)
        {
            string[] srcPar = new string[0];
            string Linea = ProgramLine;

            int indice;
            // Only the first ( and the first ) count. The text between them is split on commas
            // into srcPar, and the group is replaced by the word (). So Motor.MoveTo(a, b) becomes
            // the words Motor.MoveTo and (), with srcPar a and b. Texts are already numbers here,
            // so commas inside them cannot split arguments.
            int parPos1 = Linea.IndexOf("(");
            int parPos2 = Linea.IndexOf(")");
            if ((parPos1 >= 0) && (parPos2 > parPos1))
            {
                string src = Linea.Substring(parPos1 + 1, parPos2 - parPos1 - 1);
                srcPar = SistemaArray(src.Split(','));
                Linea = Linea.Substring(0, parPos1) + " () " + Linea.Substring(parPos2 + 1);
            }
            // SistemaArray drops the empty words left by repeated spaces.
            string[] parole = SistemaArray(Linea.Split(' '));
            if (parole.Count() > 0)
            {
                DatiValue Val;
                string strIstruzione;
                string s1;

                int posizione;

                switch (parole[0].ToUpper())
                {
                    // NewSequence(name, text): the text argument is the number EstraiStringhe
                    // left, so (n - 1) / 2 is its pair index. The pair is renamed after the
                    // sequence, so its labels read seqtxt_name_L1 and seqtxt_name_L2.
                    case "NEWSEQUENCE":
                        s1 = srcPar[0].Trim();
                        // A duplicate name sets eLabelDuplicate but the entry is still added, and
                        // lookups keep finding the earlier one.
                        if (TrovaIndiceValore(s1) >= 0) Errore = enumErrori.eLabelDuplicate;
                        Val = new DatiValue();
                        Val.UserName = s1;
                        Val.RegName = valPrefix + Val.UserName;
                        Val.Define = enumDefineType.dtCOSTANTE;
                        Val.Type = Lanvotro.ValueType.tSEQUENCE;
                        Val.nText = ((int.Parse(srcPar[1]) - 1) / 2);
                        Val.FlagBit = 0;
                        Val.Famiglia = Lanvotro.ValueLevel.JobLevel;
                        Valori.Add(Val);
                        CambiaNomeTesto(Val.nText, Val.UserName);
                        break;
                    // Same as NEWSEQUENCE except for the type; CompletaAsm gives both kinds an EQU
                    // of their pair index.
                    case "NEWTEXT":
                        s1 = srcPar[0].Trim();
                        if (TrovaIndiceValore(s1) >= 0) Errore = enumErrori.eLabelDuplicate;
                        Val = new DatiValue();
                        Val.UserName = s1;
                        Val.RegName = valPrefix + Val.UserName;
                        Val.Define = enumDefineType.dtCOSTANTE;
                        Val.Type = Lanvotro.ValueType.tTEXT;
                        Val.nText = ((int.Parse(srcPar[1]) - 1) / 2);
                        Val.FlagBit = 0;
                        Val.Famiglia = Lanvotro.ValueLevel.JobLevel;
                        Valori.Add(Val);
                        CambiaNomeTesto(Val.nText, Val.UserName);
                        break;
                    // NewConst(name, type, value): the value is parsed with en-US number format,
                    // so the decimal separator is a point whatever the machine's culture.
                    // CompletaAsm later scales it by the type's decimals.
                    case "NEWCONST":
                        s1 = srcPar[0].Trim();
                        if (TrovaIndiceValore(s1) >= 0) Errore = enumErrori.eLabelDuplicate;
                        Val = new DatiValue();
                        Val.UserName = s1;
                        Val.RegName = valPrefix + Val.UserName;
                        Val.Define = enumDefineType.dtCOSTANTE;
                        Val.Type = TipoValore(srcPar[1]);
                        Val.Value = float.Parse(srcPar[2], new CultureInfo("en-US").NumberFormat);
                        Val.FlagBit = 0;
                        Val.Famiglia = Lanvotro.ValueLevel.JobLevel;
                        Valori.Add(Val);
                        break;
                    // NewParameter(name, text, type, level or list, password). A ListItem becomes
                    // a constant whose RegName names its list, which CompletaAsm uses to number
                    // it. Any other type becomes a variable of the given level, which gets
                    // register space and a menu record.
                    case "NEWPARAMETER":
                        s1 = srcPar[0].Trim();
                        if (TrovaIndiceValore(s1) >= 0) Errore = enumErrori.eLabelDuplicate;
                        Val = new DatiValue();
                        Val.UserName = s1;
                        Val.nText = ((int.Parse(srcPar[1]) - 1) / 2);
                        Val.Type = TipoValore(srcPar[2]);
                        if (Val.Type == Lanvotro.ValueType.ListItem)
                        {
                            Val.Define = enumDefineType.dtCOSTANTE;
                            Val.RegName = srcPar[3].Trim();
                        }
                        else
                        {
                            Val.Define = enumDefineType.dtVARIABILE;
                            Val.RegName = valPrefix + Val.UserName;
                            Val.Famiglia = TipoLivello(srcPar[3]);
                        }
                        // The password is read for both kinds of parameter.
                        Val.Password = TipoPassword(srcPar[4]);
                        Valori.Add(Val);
                        break;
                    // Sub EVENT_name() is the second way to open an event handler; it needs
                    // exactly the words Sub, the event name and ().
                    case "SUB":
                        if (parole.Count() == 3)
                        {
                            if (parole[2].ToUpper() == "()")
                            {
                                switch (parole[1].ToUpper())
                                {
                                    case "EVENT_START":
                                        NewLineNumber(ProgramLine);
                                        tabJump.LineaJumpEventoStart = numLinea;
                                        break;
                                    case "EVENT_GOREST":
                                        NewLineNumber(ProgramLine);
                                        tabJump.LineaJumpEventoGoRest = numLinea;
                                        break;
                                    case "EVENT_INPUT":
                                        NewLineNumber(ProgramLine);
                                        if (srcPar.GetLength(0) < 1) Errore = enumErrori.eNoParam;
                                        if (Errore == enumErrori.eNone)
                                        {
                                            // The input number resolves through TryGetConst, so a
                                            // literal or a declared constant both work, and the
                                            // handler's line number goes into that slot of
                                            // LineaJumpEventoInput.
                                            if (TryGetConst(srcPar[0], out int N, 32))
                                            {
                                                indice = N;
                                                tabJump.LineaJumpEventoInput[indice] = numLinea;
                                            }
                                            else
                                                Errore = enumErrori.eSintassi;
                                        }
                                        break;
                                    case "EVENT_IDLE":
                                        NewLineNumber(ProgramLine);
                                        tabJump.LineaJumpEventoIdle = numLinea;
                                        break;
                                    case "EVENT_NEWS":
                                        NewLineNumber(ProgramLine);
                                        tabJump.LineaJumpEventoNews = numLinea;
                                        break;
                                    case "EVENT_INIT":
                                        NewLineNumber(ProgramLine);
                                        tabJump.LineaJumpEventoInit = numLinea;
                                        break;
                                    case "EVENT_RELEASE":
                                        NewLineNumber(ProgramLine);
                                        tabJump.LineaJumpEventoRelease = numLinea;
                                        break;
                                    case "EVENT_ENDOP":
                                        NewLineNumber(ProgramLine);
                                        tabJump.LineaJumpEventoEndOp = numLinea;
                                        break;
                                    default:
                                        Errore = enumErrori.eNoEventName;
                                        break;
                                }
                                level++;
                            }
                            else
                            {
                                Errore = enumErrori.eSintassi;
                            }

                        }
                        else
                        {
                            Errore = enumErrori.eSintassi;
                        }
                        break;
                    // event NAME opens the same handlers as Sub EVENT_NAME(). The handler starts
                    // at a new seqNNN label, whose number is stored for the event table that
                    // CompletaAsm writes.
                    case "EVENT":
                        switch (parole[1].ToUpper())
                        {
                            case "START":
                                NewLineNumber(ProgramLine);
                                tabJump.LineaJumpEventoStart = numLinea;
                                break;
                            case "GOREST":
                                NewLineNumber(ProgramLine);
                                tabJump.LineaJumpEventoGoRest = numLinea;
                                break;
                            case "INPUT":
                                NewLineNumber(ProgramLine);
                                if (srcPar.GetLength(0) < 1) Errore = enumErrori.eNoParam;
                                if (Errore == enumErrori.eNone)
                                {
                                    if (TryGetConst(srcPar[0], out int N, 32))
                                    {
                                        indice = N;
                                        tabJump.LineaJumpEventoInput[indice] = numLinea;
                                    }
                                    else
                                        Errore = enumErrori.eSintassi;
                                }
                                break;
                            case "IDLE":
                                NewLineNumber(ProgramLine);
                                tabJump.LineaJumpEventoIdle = numLinea;
                                break;
                            case "NEWS":
                                NewLineNumber(ProgramLine);
                                tabJump.LineaJumpEventoNews = numLinea;
                                break;
                            case "INIT":
                                NewLineNumber(ProgramLine);
                                tabJump.LineaJumpEventoInit = numLinea;
                                break;
                            case "RELEASE":
                                NewLineNumber(ProgramLine);
                                tabJump.LineaJumpEventoRelease = numLinea;
                                break;
                            case "ENDOP":
                                NewLineNumber(ProgramLine);
                                tabJump.LineaJumpEventoEndOp = numLinea;
                                break;
                            default:
                                Errore = enumErrori.eNoEventName;
                                break;
                        }
                        level++;
                        break;
                    // IF opens a block numbered by totTest, with the number written in three
                    // digits such as 001. It places a seqIF_n label and then the test code from
                    // CompilaTest, which branches to seqELSE_n.
                    case "IF":
                        DatiTest Dtest = new DatiTest();
                        Dtest.Indice = ++totTest;
                        Dtest.ConElse = false;
                        TestList.Push(Dtest);
                        indice = Dtest.Indice;
                        s1 = "seqIF_" + indice.ToString("000");
                        NewIstr(s1, ProgramLine);
                        // THEN is found by a case-sensitive prefix match, so it must be written in
                        // upper case. Without it, eNoTest is set and no test is compiled, though
                        // the block is already open.
                        posizione = PosizioneParola(parole, "THEN");
                        if (posizione < 0) Errore = enumErrori.eNoTest;
                        s1 = "seqELSE_" + indice.ToString("000");
                        if (Errore == enumErrori.eNone) CompilaTest(parole, 0, posizione, s1);
                        level++;
                        break;
                    // ELSE closes the then-part with a bra to seqENDIF_n and places seqELSE_n,
                    // where the test's branch lands. The stack holds struct copies, so the block
                    // is popped, changed and pushed back.
                    case "ELSE":
                        level--;
                        Dtest = TestList.Pop();
                        Dtest.ConElse = true;
                        TestList.Push(Dtest);
                        indice = Dtest.Indice;
                        s1 = "\tbra\t\tseqENDIF_" + indice.ToString("000");
                        NewIstr(s1, ProgramLine);
                        s1 = "seqELSE_" + indice.ToString("000");
                        NewIstr(s1, ProgramLine);
                        level++;
                        break;
                    // Without an ELSE, the seqELSE_n label is placed here so that the test's
                    // branch still has a target; seqENDIF_n then ends the block. An ELSE or ENDIF
                    // with no open IF makes Stack.Pop throw InvalidOperationException.
                    case "ENDIF":
                        level--;
                        Dtest = TestList.Pop();
                        indice = Dtest.Indice;
                        if (!Dtest.ConElse)
                        {
                            s1 = "seqELSE_" + indice.ToString("000");
                            NewIstr(s1, ProgramLine);
                        }
                        s1 = "seqENDIF_" + indice.ToString("000");
                        NewIstr(s1, ProgramLine);
                        break;
                    // Each motor function is a call through SEQ_EXE_FUN. The function's seqFUN_
                    // symbol is loaded with movlw, a bra jumps to SEQ_EXE_FUN, and a new seqNNN
                    // label follows. That label takes the next line number, so it also gets an
                    // entry in the bra table CompletaAsm writes.
                    case "MOTOR.ENABLE":
                        if (parole.Count() == 2)
                        {
                            if (parole[1].ToUpper() == "()")
                            {
                                numLinea++;
                                strIstruzione = "\tmovlw\tseqFUN_ENABLE";
                                NewIstr(strIstruzione, ProgramLine);
                                strIstruzione = "\tbra\t\tSEQ_EXE_FUN";
                                NewIstr(strIstruzione);
                                strIstruzione = "seq" + numLinea.ToString("000");
                                NewIstr(strIstruzione);
                            }
                            else Errore = enumErrori.eSintassi;
                        }
                        else Errore = enumErrori.eSintassi;
                        break;
                    case "MOTOR.DISABLE":
                        if (parole.Count() == 2)
                        {
                            if (parole[1].ToUpper() == "()")
                            {
                                numLinea++;
                                strIstruzione = "\tmovlw\tseqFUN_DISABLE";
                                NewIstr(strIstruzione, ProgramLine);
                                strIstruzione = "\tbra\t\tSEQ_EXE_FUN";
                                NewIstr(strIstruzione);
                                strIstruzione = "seq" + numLinea.ToString("000");
                                NewIstr(strIstruzione);
                            }
                            else Errore = enumErrori.eSintassi;
                        }
                        else Errore = enumErrori.eSintassi;
                        break;
                    case "MOTOR.RUNOP":
                        if (parole.Count() == 2)
                        {
                            if (parole[1].ToUpper() == "()")
                            {
                                numLinea++;
                                strIstruzione = "\tmovlw\tseqFUN_RUNOP";
                                NewIstr(strIstruzione, ProgramLine);
                                strIstruzione = "\tbra\t\tSEQ_EXE_FUN";
                                NewIstr(strIstruzione);
                                strIstruzione = "seq" + numLinea.ToString("000");
                                NewIstr(strIstruzione);
                            }
                            else Errore = enumErrori.eSintassi;
                        }
                        else Errore = enumErrori.eSintassi;
                        break;
                    // RunRelease loads seqFUN_RELEASE; otherwise it follows the same call pattern
                    // as Enable, Disable and RunOp.
                    case "MOTOR.RUNRELEASE":
                        if (parole.Count() == 2)
                        {
                            if (parole[1].ToUpper() == "()")
                            {
                                numLinea++;
                                strIstruzione = "\tmovlw\tseqFUN_RELEASE";
                                NewIstr(strIstruzione, ProgramLine);
                                strIstruzione = "\tbra\t\tSEQ_EXE_FUN";
                                NewIstr(strIstruzione);
                                strIstruzione = "seq" + numLinea.ToString("000");
                                NewIstr(strIstruzione);
                            }
                            else Errore = enumErrori.eSintassi;
                        }
                        else Errore = enumErrori.eSintassi;
                        break;
                    // Popup(x) loads x as one byte into seqV1L through PushValue before the call.
                    case "POPUP":
                        if (parole.Count() == 2)
                        {
                            if (parole[1].ToUpper() == "()")
                            {
                                numLinea++;
                                PushValue8(srcPar[0], 1);
                                strIstruzione = "\tmovlw\tseqFUN_POPUP";
                                NewIstr(strIstruzione, ProgramLine);
                                strIstruzione = "\tbra\t\tSEQ_EXE_FUN";
                                NewIstr(strIstruzione);
                                strIstruzione = "seq" + numLinea.ToString("000");
                                NewIstr(strIstruzione);
                            }
                            else Errore = enumErrori.eSintassi;
                        }
                        else Errore = enumErrori.eSintassi;
                        break;
                    // MoveTo(a, b) loads a into seqV1L and seqV1H and b into seqV2L and seqV2H
                    // before the call. A one-byte argument is widened by a clrf of the high
                    // register.
                    case "MOTOR.MOVETO":
                        if (parole.Count() == 2)
                        {
                            if (parole[1].ToUpper() == "()")
                            {
                                numLinea++;
                                PushValue16(srcPar[0], 1);
                                PushValue16(srcPar[1], 2);
                                strIstruzione = "\tmovlw\tseqFUN_MOVETO";
                                NewIstr(strIstruzione, ProgramLine);
                                strIstruzione = "\tbra\t\tSEQ_EXE_FUN";
                                NewIstr(strIstruzione);
                                strIstruzione = "seq" + numLinea.ToString("000");
                                NewIstr(strIstruzione);
                            }
                            else Errore = enumErrori.eSintassi;
                        }
                        else Errore = enumErrori.eSintassi;
                        break;
                    // SetOut and ResetOut take no line number: they load their argument into
                    // seqV0L and call the routine directly with rcall.
                    case "INSTRUMENT.SETOUT":
                        if (parole.Count() == 2)
                        {
                            if (parole[1].ToUpper() == "()")
                            {
                                PushValue8(srcPar[0], 0);
                                strIstruzione = "\trcall\tSetOutput";
                                NewIstr(strIstruzione, ProgramLine);
                            }
                            else Errore = enumErrori.eSintassi;
                        }
                        else Errore = enumErrori.eSintassi;
                        break;
                    case "INSTRUMENT.RESETOUT":
                    // A second spelling accepted for the same command.
                    case "INTRUMENT.RESETOUT":
                        if (parole.Count() == 2)
                        {
                            if (parole[1].ToUpper() == "()")
                            {
                                PushValue8(srcPar[0], 0);
                                strIstruzione = "\trcall\tResetOutput";
                                NewIstr(strIstruzione, ProgramLine);
                            }
                            else Errore = enumErrori.eSintassi;
                        }
                        else Errore = enumErrori.eSintassi;
                        break;
                    // END SUB closes a handler with a bra to SEQ_RETURN, and at the outermost
                    // level it also adds a blank listing line. END MODULE emits nothing.
                    case "END":
                        if (parole.Count() == 2)
                        {
                            if (parole[1].ToUpper() == "SUB")
                            {
                                level--;
                                strIstruzione = "\tbra\t\tSEQ_RETURN";
                                NewIstr(strIstruzione, ProgramLine);
                                if (level < 1)
                                {
                                    level = 0;
                                    strIstruzione = "";
                                    NewIstr(strIstruzione);
                                }
                            }
                            else if (parole[1].ToUpper() == "MODULE")
                            {
                                strIstruzione = "";
                            }
                            else
                            {
                                Errore = enumErrori.eSintassi;
                            }
                        }
                        else
                        {
                            Errore = enumErrori.eSintassi;
                        }
                        break;
                    // RETURN works like END SUB: it lowers level and branches to SEQ_RETURN, so a
                    // RETURN inside an IF also lowers the indent of the lines after it.
                    case "RETURN":
                        level--;
                        strIstruzione = "\tbra\t\tSEQ_RETURN";
                        NewIstr(strIstruzione, ProgramLine);
                        if (level < 1)
                        {
                            level = 0;
                            strIstruzione = "";
                            NewIstr(strIstruzione);
                        }
                        break;
                    // IMPORTS and MODULE lines are accepted and emit nothing.
                    case "IMPORTS":
                        break;
                    case "MODULE":
                        break;
                    case "DIM":
                        // Expects exactly eight words: DIM name AS Lanvotro.Parameter = NEW
                        // Lanvotro.Parameter (). The arguments are text, type, level or list name,
                        // and password.
                        if (parole.Count() == 8)
                        {
                            if (parole[2].ToUpper() == "AS")
                            {
                                if ((parole[3].ToUpper() == "LANVOTRO.PARAMETER") || (parole[3].ToUpper() == "LANVOTRO.OUTPUT") || (parole[3].ToUpper() == "LANVOTRO.INPUT"))
                                {
                                    if (parole[4].ToUpper() == "=")
                                    {
                                        if (parole[5].ToUpper() == "NEW")
                                        {
                                            if (((parole[6].ToUpper() == "LANVOTRO.PARAMETER") || (parole[3].ToUpper() == "LANVOTRO.OUTPUT")) || (parole[3].ToUpper() == "LANVOTRO.INPUT"))
                                            {
                                                if (parole[7].ToUpper() == "()")
                                                {
                                                    s1 = parole[1].Trim();
                                                    if (TrovaIndiceValore(s1) < 0)
                                                    {
                                                        Val = new DatiValue();
                                                        Val.UserName = s1;
                                                        // Input and output declarations become dtSYSTEM
                                                        // entries whose Value is the second argument, parsed
                                                        // with en-US format. They get no RegName, and
                                                        // CompletaAsm emits no table or EQU for them.
                                                        if ((parole[3].ToUpper() == "LANVOTRO.OUTPUT") || (parole[3].ToUpper() == "LANVOTRO.INPUT"))
                                                        {
                                                            Val.Define = enumDefineType.dtSYSTEM;
                                                            if (parole[3].ToUpper() == "LANVOTRO.INPUT") Val.Type = Lanvotro.ValueType.tINPUT;
                                                            if (parole[3].ToUpper() == "LANVOTRO.OUTPUT") Val.Type = Lanvotro.ValueType.tOUTPUT;
                                                            Val.Value = float.Parse(srcPar[1], new CultureInfo("en-US").NumberFormat);
                                                            Val.FlagBit = 0;
                                                            Val.Famiglia = Lanvotro.ValueLevel.JobLevel;
                                                        }
                                                        else if (parole[6].ToUpper() == "LANVOTRO.PARAMETER")
                                                        {
                                                            Val.nText = ((int.Parse(srcPar[0]) - 1) / 2);
                                                            Val.Type = TipoValore(srcPar[1]);
                                                            if (Val.Type == Lanvotro.ValueType.ListItem)
                                                            {
                                                                Val.Define = enumDefineType.dtCOSTANTE;
                                                                Val.RegName = srcPar[2].Trim();
                                                            }
                                                            else
                                                            {
                                                                Val.Define = enumDefineType.dtVARIABILE;
                                                                Val.RegName = valPrefix + Val.UserName;
                                                                Val.Famiglia = TipoLivello(srcPar[2]);
                                                            }
                                                            Val.Password = TipoPassword(srcPar[3]);
                                                        }
                                                        else
                                                        {
                                                            Errore = enumErrori.eSintassi;
                                                        }
                                                        Valori.Add(Val);

                                                    }
                                                    else Errore = enumErrori.eLabelDuplicate;
                                                }
                                                else
                                                {
                                                    Errore = enumErrori.eSintassi;
                                                }
                                            }
                                            else
                                            {
                                                Errore = enumErrori.eSintassi;
                                            }
                                        }
                                        else
                                        {
                                            Errore = enumErrori.eSintassi;
                                        }
                                    }
                                    else
                                    {
                                        Errore = enumErrori.eSintassi;
                                    }
                                }
                                else
                                {
                                    Errore = enumErrori.eSintassi;
                                }
                            }
                            else
                            {
                                Errore = enumErrori.eSintassi;
                            }
                        }
                        else
                        {
                            Errore = enumErrori.eSintassi;
                        }
                        break;
                    default:
                        // An assignment a = b: a must be a declared name, and b a name or literal
                        // that TrovaIndice resolves. lfsr points FSR0 at a's register, the low one
                        // for two bytes, and b is stored through POSTINC0, low byte first.
                        if (parole.Count() >= 3)
                        {
                            if (parole[1].ToUpper() == "=")
                            {
                                int ii = TrovaIndiceValore(parole[0]);
                                int ii2 = TrovaIndice(parole[2]);
                                if ((ii >= 0) && (ii2 >= 0))
                                {
                                    PushAddres(ii);
                                    // A two-byte target takes a one-byte source in its low byte,
                                    // with a clrf for the high byte. A one-byte target accepts
                                    // only a one-byte source. Other size pairs set eSintassi.
                                    if (NumeroByteValore(Valori[ii]) == 2)
                                    {
                                        if (NumeroByteValore(Valori[ii2]) == 2)
                                        {
                                            PushValue(ii2, "POSTINC0", "POSTINC0");
                                        }
                                        else
                                        {
                                            PushValue(ii2, "POSTINC0");
                                            strIstruzione = "\tclrf\tPOSTINC0";
                                            NewIstr(strIstruzione);
                                        }
                                    }
                                    else if ((NumeroByteValore(Valori[ii]) == 1) && (NumeroByteValore(Valori[ii2]) == 1))
                                    {
                                        PushValue(ii2, "POSTINC0");
                                    }
                                    else
                                        Errore = enumErrori.eSintassi;
                                }
                                else
                                    Errore = enumErrori.eSintassi;
                            }
                        }
                        else
                            Errore = enumErrori.eSintassi;
                        break;
                }
            }
        }
        /// <summary>
        /// Trims each part and keeps the non-empty ones in order, counting first so that the result
        /// has no empty slots; splitting a, ,b on commas gives a and b.
        /// </summary>
        private string[] SistemaArray(string[] source)
        {
            int i;
            int n = 0;
            for (i = 0; i < source.Count(); i++)
            {
                string ST = source[i].Trim();
                if (ST.Length > 0) n++;
            }
            string[] dest1 = new string[n];

            n = 0;
            for (i = 0; i < source.Count(); i++)
            {
                string ST = source[i].Trim();
                if (ST.Length > 0) dest1[n++] = ST;
            }
            return dest1;
        }

        /// <summary>
        /// Accepts each type name bare or with the Lanvotro. prefix, ignoring case. An unknown name
        /// sets eTipoValore and returns tNULL.
        /// </summary>
        private Lanvotro.ValueType TipoValore(string NomeTipo)
        {
            string Nt = NomeTipo.Trim().ToUpper();
            if (Nt == "SPEED") return Lanvotro.ValueType.Speed;
            else if (Nt == "LANVOTRO.SPEED") return Lanvotro.ValueType.Speed;
            else if (Nt == "TEXT") return Lanvotro.ValueType.tTEXT;
            else if (Nt == "LANVOTRO.TEXT") return Lanvotro.ValueType.tTEXT;
            else if (Nt == "SEQUENCE") return Lanvotro.ValueType.tSEQUENCE;
            else if (Nt == "LANVOTRO.SEQUENCE") return Lanvotro.ValueType.tSEQUENCE;
            else if (Nt == "FORCE") return Lanvotro.ValueType.Force;
            else if (Nt == "LANVOTRO.FORCE") return Lanvotro.ValueType.Force;
            else if (Nt == "POSITION") return Lanvotro.ValueType.Position;
            else if (Nt == "LANVOTRO.POSITION") return Lanvotro.ValueType.Position;
            else if (Nt == "INPUT") return Lanvotro.ValueType.tINPUT;
            else if (Nt == "LANVOTRO.INPUT") return Lanvotro.ValueType.tINPUT;
            else if (Nt == "OUTPUT") return Lanvotro.ValueType.tOUTPUT;
            else if (Nt == "LANVOTRO.OUTPUT") return Lanvotro.ValueType.tOUTPUT;
            else if (Nt == "OPTION") return Lanvotro.ValueType.Option;
            else if (Nt == "LANVOTRO.OPTION") return Lanvotro.ValueType.Option;
            else if (Nt == "LIST") return Lanvotro.ValueType.List;
            else if (Nt == "LANVOTRO.LIST") return Lanvotro.ValueType.List;
            else if (Nt == "LISTITEM") return Lanvotro.ValueType.ListItem;
            else if (Nt == "LANVOTRO.LISTITEM") return Lanvotro.ValueType.ListItem;
            else if (Nt == "TIMER") return Lanvotro.ValueType.Timer;
            else if (Nt == "LANVOTRO.TIMER") return Lanvotro.ValueType.Timer;
            else
            {
                Errore = enumErrori.eTipoValore;
                return Lanvotro.ValueType.tNULL;
            }
        }
        /// <summary>
        /// Maps a password name, bare or with the Lanvotro. prefix and in any case, to
        /// Lanvotro.Password; an unknown name sets eTipoValore and gives NoPassword.
        /// </summary>
        private Lanvotro.Password TipoPassword(string NomeTipo)
        {
            string Nt = NomeTipo.Trim().ToUpper();
            if (Nt == "CONFIGURATIONPASSWORD") return Lanvotro.Password.ConfigurationPassword;
            else if (Nt == "LANVOTRO.CONFIGURATIONPASSWORD") return Lanvotro.Password.ConfigurationPassword;
            else if (Nt == "EDITJOBPASSWORD") return Lanvotro.Password.EditJobPassword;
            else if (Nt == "LANVOTRO.EDITJOBPASSWORD") return Lanvotro.Password.EditJobPassword;
            else if (Nt == "USERPASSWORD") return Lanvotro.Password.pUser;
            else if (Nt == "LANVOTRO.USERPASSWORD") return Lanvotro.Password.pUser;
            else if (Nt == "MAINTENANCEPASSWORD") return Lanvotro.Password.pMaintenance;
            else if (Nt == "LANVOTRO.MAINTENANCEPASSWORD") return Lanvotro.Password.pMaintenance;
            else if (Nt == "CALIBRATIONPASSWORD") return Lanvotro.Password.CalibrationPassword;
            else if (Nt == "LANVOTRO.CALIBRATIONPASSWORD") return Lanvotro.Password.CalibrationPassword;
            else if (Nt == "NULLPASSWORD") return Lanvotro.Password.NoPassword;
            else if (Nt == "LANVOTRO.NULLPASSWORD") return Lanvotro.Password.NoPassword;
            else
            {
                Errore = enumErrori.eTipoValore;
                return Lanvotro.Password.NoPassword;
            }

        }
        /// <summary>
        /// Maps a level name in the same way. An unknown name sets eTipoValore and gives lNone,
        /// which RegOffset, RegName and TrueOffset also reject.
        /// </summary>
        private Lanvotro.ValueLevel TipoLivello(string NomeTipo)
        {
            string Nt = NomeTipo.Trim().ToUpper();
            if (Nt == "CONFIGURATIONLEVEL") return Lanvotro.ValueLevel.ConfigurationLevel;
            else if (Nt == "LANVOTRO.CONFIGURATIONLEVEL") return Lanvotro.ValueLevel.ConfigurationLevel;
            else if (Nt == "JOBLEVEL") return Lanvotro.ValueLevel.JobLevel;
            else if (Nt == "LANVOTRO.JOBLEVEL") return Lanvotro.ValueLevel.JobLevel;
            else if (Nt == "PHASELEVEL") return Lanvotro.ValueLevel.PhaseLevel;
            else if (Nt == "LANVOTRO.PHASELEVEL") return Lanvotro.ValueLevel.PhaseLevel;
            else if (Nt == "MEASURELEVEL") return Lanvotro.ValueLevel.lMeasure;
            else if (Nt == "LANVOTRO.MEASURELEVEL") return Lanvotro.ValueLevel.lMeasure;
            else if (Nt == "REMOTELEVEL") return Lanvotro.ValueLevel.lExternal;
            else if (Nt == "LANVOTRO.REMOTELEVEL") return Lanvotro.ValueLevel.lExternal;
            else
            {
                Errore = enumErrori.eTipoValore;
                return Lanvotro.ValueLevel.lNone;
            }

        }
        private string NomeValoreInterno(string Nome)
        {
            var Nt = Nome.Trim().ToUpper();
            if (Nt == "POSITION") return "Position";
            else if (Nt == "LANVOTRO.POSITION") return "Position";
            else
            {
                Errore = enumErrori.eTipoValore;
                return Nome;
            }
        }
        /// <summary>
        /// Gives the name used in listing comments and in test routine names such as TestPosition.
        /// ListItem and List both give List; a type without a case sets eNoTest and gives xxx.
        /// </summary>
        private string TipoValoreToString(Lanvotro.ValueType Tipo)
        {
            string s;
            switch (Tipo)
            {
                case Lanvotro.ValueType.tINPUT:
                    s = "Input";
                    break;
                case Lanvotro.ValueType.tOUTPUT:
                    s = "Output";
                    break;
                case Lanvotro.ValueType.Force:
                    s = "Force";
                    break;
                case Lanvotro.ValueType.Option:
                    s = "Option";
                    break;
                case Lanvotro.ValueType.ListItem:
                    s = "List";
                    break;
                case Lanvotro.ValueType.Position:
                    s = "Position";
                    break;
                case Lanvotro.ValueType.Speed:
                    s = "Speed";
                    break;
                case Lanvotro.ValueType.tTEXT:
                    s = "Text";
                    break;
                case Lanvotro.ValueType.tSEQUENCE:
                    s = "Sequence";
                    break;
                case Lanvotro.ValueType.Timer:
                    s = "Timer";
                    break;
                case Lanvotro.ValueType.List:
                    s = "List";
                    break;
                default:
                    s = "xxx";
                    Errore = enumErrori.eNoTest;
                    break;
            }
            return s;
        }
        /// <summary>
        /// Compiles the words between IF and THEN. One word tests a single value; three words
        /// compare two values by their sizes. The operands go into the V parameter registers or W,
        /// a SEQ_Test routine named by size and operator is called, and bz or bnz branches to
        /// labelElse. Operands and operator must be separate words, so a&gt;=b counts as one word.
        /// </summary>
        private void CompilaTest(string[] Parole, int posIF, int posThen, string labelElse)
        {
            int indiceVal1;
            int indiceVal2;
            bool elseOn = false;
            bool negativo = false;
            bool segno = false;
            string tipo = "", istr = "", signStr = "";


            // posThen - posIF - 1 is the number of words in the test. None sets eNoTest here, and
            // any count other than 1 or 3 ends in eNoTest below.
            if ((posThen - posIF - 1) < 1) Errore = enumErrori.eNoTest;
            if ((posThen - posIF - 1) == 1)
            {

                // A one-word test needs a declared name. Its size decides how it is loaded before
                // an rcall of Test plus its type name, such as TestPosition.
                indiceVal1 = TrovaIndiceValore(Parole[posIF + 1]);
                if (indiceVal1 >= 0)
                {
                    tipo = TipoValoreToString(Valori[indiceVal1].Type);

                    if (Errore == enumErrori.eNone)
                    {
                        // A two-byte value goes to seqV1L and seqV1H; a one-byte value goes to W,
                        // because PushValue with no destination loads W.
                        if (NumeroByteValore(Valori[indiceVal1]) == 2)
                        {
                            PushValue16(indiceVal1, 1);
                            istr = "\trcall\tTest" + tipo;
                            NewIstr(istr);
                        }
                        else if (NumeroByteValore(Valori[indiceVal1]) == 1)
                        {
                            PushValue(indiceVal1);
                            istr = "\trcall\tTest" + tipo;
                            NewIstr(istr);
                        }
                        else if (NumeroByteValore(Valori[indiceVal1]) == 8)
                        {
                            PushValue(indiceVal1);
                            if (negativo == false) istr = "\tbtfss"; else istr = "\tbtfsc";
                            istr = istr + "\t" + Valori[indiceVal1].RegName + "," + Valori[indiceVal1].FlagBit.ToString();
                            NewIstr(istr);
                            istr = "\tbra\t\t" + labelElse;
                            NewIstr(istr);
                            elseOn = true;

                        }
                        else
                            Errore = enumErrori.eNoTest;
                    }
                }
                else
                {
                    Errore = enumErrori.eSintassi;
                }
            }
            else if ((posThen - posIF - 1) == 3)
            {
                // Both operands are looked up by name alone, with no literal parsing, so a number
                // works only if an earlier line already entered it as a temporary constant.
                indiceVal1 = TrovaIndiceValore(Parole[posIF + 1]);
                indiceVal2 = TrovaIndiceValore(Parole[posIF + 3]);
                if ((indiceVal1 >= 0) && (indiceVal2 >= 0))
                {
                    // If either operand has two bytes, both are loaded as 16-bit values into V1
                    // and V2, and a one-byte operand gets its high register cleared. Two one-byte
                    // operands use the Byte routines.
                    if ((NumeroByteValore(Valori[indiceVal1]) == 2) || (NumeroByteValore(Valori[indiceVal2]) == 2))
                    {
                        PushValue16(indiceVal1, 1);
                        PushValue16(indiceVal2, 2);
                        if ((Valori[indiceVal1].Type == Lanvotro.ValueType.Speed) || (Valori[indiceVal2].Type == Lanvotro.ValueType.Position))
                        {
                            tipo = "Position";
                        }
                        else
                        {
                            tipo = "Value";
                        }
                    }
                    else if ((NumeroByteValore(Valori[indiceVal1]) == 1) && (NumeroByteValore(Valori[indiceVal2]) == 1))
                    {
                        PushValue8(indiceVal1, 1);
                        PushValue8(indiceVal2, 2);
                        tipo = "Byte";
                    }

                }
                // An unknown name, or sizes with no test routine, leave no routine to call.
                if (tipo == "") Errore = enumErrori.eSintassi;

                if (Errore == enumErrori.eNone)
                {
                    // segno stays false here, so < gives LT, > gives GT, <= or =< gives EQLT, and
                    // >= or => gives EQGT. The forms =, ==, <> and != all give EQ, and the last
                    // two set negativo, so the branch becomes bnz.
                    switch (Parole[posIF + 2].ToUpper())
                    {
                        case "<>":
                        case "!=":
                            signStr = "EQ";
                            negativo = true;
                            break;
                        case "=":
                        case "==":
                            signStr = "EQ";
                            break;
                        case "<":
                            if (segno) signStr = "EQGT"; else signStr = "LT";
                            break;
                        case ">":
                            if (segno) signStr = "EQLT"; else signStr = "GT";
                            break;
                        case "<=":
                        case "=<":
                            if (segno) signStr = "GT"; else signStr = "EQLT";
                            break;
                        case ">=":
                        case "=>":
                            if (segno) signStr = "LT"; else signStr = "EQGT";
                            break;
                        default:
                            Errore = enumErrori.eSintassi;
                            break;

                    }
                }
            }
            else
            {
                Errore = enumErrori.eNoTest;
            }

            if (Errore == enumErrori.eNone)
            {
                if (elseOn == false)
                {
                    // For example IF a >= b THEN with two one-byte values, as the first IF of a
                    // compile, emits rcall SEQ_TestByteEQGT then bz seqELSE_001.
                    istr = "\trcall\tSEQ_Test" + tipo + signStr;
                    NewIstr(istr);
                    if (negativo == false) istr = "\tbz\t"; else istr = "\tbnz\t";
                    istr = istr + "\t" + labelElse;
                    NewIstr(istr);
                }

            }

        }
        /// <summary>
        /// Finds a name, or else enters a decimal or 0x-prefixed hex literal as a dtTEMPCONST of
        /// type Int named by its decimal value, so 0x10 is stored as 16. Bad digits after 0x make
        /// Convert.ToInt32 throw FormatException; any other unreadable name sets eCompiler and
        /// gives -1.
        /// </summary>
        private int TrovaIndice(string nome)
        {
            int ind = TrovaIndiceValore(nome);

            if (ind < 0)
            {
                int valore;
                bool ok = false;
                if (nome.IndexOf("0x") == 0)
                {
                    valore = Convert.ToInt32(nome.Substring(2), 16);
                    ok = true;
                }
                else
                {
                    ok = int.TryParse(nome, out valore);
                }
                if (ok)
                {
                    DatiValue New;
                    New = new DatiValue();
                    New.Define = enumDefineType.dtTEMPCONST;
                    New.Value = valore;
                    New.UserName = valore.ToString();
                    New.RegName = valore.ToString();
                    New.Type = Lanvotro.ValueType.Int;
                    Valori.Add(New);
                    ind = Valori.Count - 1;
                }
                else Errore = enumErrori.eCompiler;
            }

            return ind;
        }
        /// <summary>
        /// Linear search on UserName with the query trimmed, ignoring case; returns the first match
        /// or -1.
        /// </summary>
        private int TrovaIndiceValore(string nome)
        {
            int trovato = -1;
            for (int i = 0; i < Valori.Count(); i++)
            {
                string nomeUP = (Valori[i].UserName).ToUpper();
                string nomeDaCercareUP = nome.Trim().ToUpper();
                if (nomeUP == nomeDaCercareUP)
                {
                    trovato = i;
                    break;
                }
            }
            return trovato;
        }
        /// <summary>
        /// Index of the first word that begins with parola, compared with case, or -1; a word such
        /// as THENX also matches.
        /// </summary>
        private int PosizioneParola(string[] matrice, string parola)
        {
            for (int i = 0; i < matrice.Count(); i++)
            {
                if (matrice[i].IndexOf(parola) == 0) return i;
            }
            return -1;

        }
        /// <summary>
        /// Finishes the listing after the last source line. It gives each variable its register
        /// offset and appends the menu table and the text table. It then inserts at the top the EQU
        /// lines for texts, sequences, list items, constants and variable registers, then the
        /// header blocks and the line branch table. The counter i is the insert position, so these
        /// lines keep their order ahead of the compiled program.
        /// </summary>
        private void CompletaAsm()
        {
            string etic;
            string Istr;
            string extra;
            int i = 0;
            int j = 1;
            regJob = 0;
            regPhase = 0;
            regConf = 0;
            regMeasure = 0;
            regExtern = 0;
            int offset;

            // assegna gli offset
            for (int iVal = 0; iVal < Valori.Count; iVal++)
            {
                DatiValue Val = Valori[iVal];
                if (Val.Define == enumDefineType.dtVARIABILE)
                {
                    if (NumeroByteValore(Val) > 0)
                    {
                        offset = RegOffset(Val);
                        CambiaOffsetValore(iVal, offset);
                    }
                }
            }

            // j counts the variables for the first byte of seqMENUtable; the other five bytes are
            // written as given.
            j = 0;
            foreach (var Val in Valori)
            {
                if (Val.Define == enumDefineType.dtVARIABILE)
                {
                    j++;
                }
            }
            // tabelle di menu
            Istr = "seqMENUtable\t\tDB";
            Istr = Istr + "\t" + j.ToString();
            Istr += ", 22, 22, 22, 22, 22";
            NewIstr(Istr);
            // One DATA word per variable pointing at its seqval_ record, in the same order as the
            // records.
            foreach (var Val in Valori)
            {
                if (Val.Define == enumDefineType.dtVARIABILE)
                {
                    etic = "\tDATA";
                    Istr = AddTestoTabulato(etic, "seqval_" + Val.UserName, 3);
                    NewIstr(Istr);
                }
            }
            NewIstr("");
            // Each record lists family, type and true offset as numbers, then FlagBit, the text
            // pair index, and the name as a zero-ended text. CreateHex pads a DB line with an odd
            // byte count by one 0xFF.
            foreach (var Val in Valori)
            {
                if (Val.Define == enumDefineType.dtVARIABILE)
                {
                    etic = "seqval_" + Val.UserName;
                    Istr = "DB\t" + ((int)Val.Famiglia).ToString();
                    Istr = Istr + ", " + ((int)Val.Type).ToString();
                    Istr = Istr + ", " + TrueOffset(Val).ToString();
                    Istr = Istr + ", " + Val.FlagBit.ToString();
                    Istr = Istr + ", " + Val.nText.ToString();
                    Istr = Istr + ", \"" + Val.UserName + "\", 0x0";
                    Istr = AddTestoTabulato(etic, Istr, 6);
                    NewIstr(Istr);

                }
            }

            NewIstr("\t\t\t\t\t\t;");
            // tabella dei testi
            Istr = "seqTEXTtable";
            NewIstr(Istr);
            // Each DATA line carries the labels of both versions of one text, so text pair k is
            // entry k of this table.
            for (int iTxt = 0; iTxt < TextList.Count(); iTxt = iTxt + 2)
            {
                etic = "\tDATA";
                Istr = AddTestoTabulato(etic, "seqtxt_" + TextList[iTxt].Name + ", seqtxt_" + TextList[iTxt + 1].Name, 3);
                NewIstr(Istr);
            }
            NewIstr("");
            // Each version is written as a zero-ended DB text. SistemaTesto turns the source's
            // doubled quotes into \", so that DatiDB reads the text back whole.
            foreach (var Tst in TextList)
            {
                etic = "seqtxt_" + Tst.Name;
                Istr = AddTestoTabulato(etic, "DB", 6);
                extra = SistemaTesto(Tst.Text);
                Istr = AddTestoTabulato(Istr, extra + ", 0x0", 7);
                NewIstr(Istr);
            }

            // These EQU lines are inserted from the top of the listing and so precede everything
            // compiled earlier.
            foreach (var Val in Valori)
            {
                if ((Val.Type == Lanvotro.ValueType.tTEXT) || (Val.Type == Lanvotro.ValueType.tSEQUENCE))
                {
                    etic = Val.RegName;
                    Istr = AddTestoTabulato(etic, "equ", 5);
                    // A text or sequence name stands for its text pair index.
                    Istr = AddTestoTabulato(Istr, Val.nText.ToString(), 6);
                    NewIstr(Istr, Val.UserName + " [" + TipoValoreToString(Val.Type) + "]", i++);
                }
                // List items are numbered 0, 1, 2… in declaration order among the items whose
                // RegName names this list, compared without case. Items A then B of list L become
                // seq_A EQU 0 and seq_B EQU 1.
                if (Val.Type == Lanvotro.ValueType.List)
                {
                    j = 0;
                    foreach (var eVal in Valori)
                    {
                        if (eVal.Type == Lanvotro.ValueType.ListItem)
                        {
                            if (eVal.RegName.ToUpper() == Val.UserName.ToUpper())
                            {
                                etic = valPrefix + eVal.UserName;
                                Istr = AddTestoTabulato(etic, "EQU", 5);
                                Istr = AddTestoTabulato(Istr, j.ToString(), 6);
                                NewIstr(Istr, eVal.UserName + " [" + Val.UserName + "]", i++);
                                j++;
                            }
                        }
                    }
                }
            }

            foreach (var Val in Valori)
            {
                if (Val.Define == enumDefineType.dtCOSTANTE)
                {
                    // j becomes the type's scale 10^decimals, or 1 for types without one; a
                    // Position of 12.5 with decimalsPosition 2 gives EQU 1250. Math.Round rounds
                    // halves to even, so 0.25 scaled by 10 gives 2.
                    j = 1;
                    if (Val.Type == Lanvotro.ValueType.Force) j = (int)Math.Pow(10, settings.decimalsForce);
                    if (Val.Type == Lanvotro.ValueType.Position) j = (int)Math.Pow(10, settings.decimalsPosition);
                    if (Val.Type == Lanvotro.ValueType.Speed) j = (int)Math.Pow(10, settings.decimalsSpeed);
                    if (Val.Type == Lanvotro.ValueType.Timer) j = (int)Math.Pow(10, settings.decimalsTimer);

                    // Text, sequence and list item constants got their EQU in the loop above. A
                    // constant of any type without a case here sets eSintassi.
                    switch (Val.Type)
                    {
                        case Lanvotro.ValueType.ListItem:
                        case Lanvotro.ValueType.tTEXT:
                        case Lanvotro.ValueType.tSEQUENCE:
                            break;
                        case Lanvotro.ValueType.Position:
                        case Lanvotro.ValueType.Force:
                        case Lanvotro.ValueType.Speed:
                        case Lanvotro.ValueType.Timer:
                        case Lanvotro.ValueType.tINPUT:
                        case Lanvotro.ValueType.tOUTPUT:
                            etic = Val.RegName;
                            Istr = AddTestoTabulato(etic, "EQU", 5);
                            Istr = AddTestoTabulato(Istr, Math.Round(Val.Value * j).ToString(), 6);
                            NewIstr(Istr, Val.UserName + " [" + TipoValoreToString(Val.Type) + "]", i++);
                            break;
                        default:
                            Errore = enumErrori.eSintassi;
                            break;

                    }
                }
                else if (Val.Define == enumDefineType.dtVARIABILE)
                {
                    // A two-byte variable gets an L and an H symbol at Offset and Offset + 1 of
                    // its family, such as seq_SpeedL equ seqPHASE04 and seq_SpeedH equ seqPHASE05.
                    // PushValue and PushAddres use those suffixed names.
                    int nb = NumeroByteValore(Val);
                    if (nb == 2)
                    {
                        etic = Val.RegName;
                        Istr = AddTestoTabulato(etic + "L", "equ", 5);
                        string reg = RegName(Val.Famiglia, Val.Offset);
                        Istr = AddTestoTabulato(Istr, reg, 6);
                        NewIstr(Istr, Val.UserName + " [" + TipoValoreToString(Val.Type) + " byte low]", i++);
                        etic = Val.RegName;
                        Istr = AddTestoTabulato(etic + "H", "equ", 5);
                        reg = RegName(Val.Famiglia, Val.Offset+1);
                        Istr = AddTestoTabulato(Istr, reg, 6);
                        NewIstr(Istr, Val.UserName + " [" + TipoValoreToString(Val.Type) + " byte high]", i++);
                    }
                    if (nb == 1)
                    {
                        etic = Val.RegName;
                        Istr = AddTestoTabulato(etic, "equ", 5);
                        string reg = RegName(Val.Famiglia, Val.Offset);
                        Istr = AddTestoTabulato(Istr, reg, 6);
                        NewIstr(Istr, Val.UserName + " [" + TipoValoreToString(Val.Type) + "]", i++);
                    }
                }
            }

            NewIstr("", "", i++);
            // The header starts at the Address from settings with a ten-byte block. Its seventh
            // byte holds the language numbers as two hex digits, Lingua2 high and Lingua1 low, so
            // IT first and EN second give 0x31.
            int mem = Address;
            NewIstr("\torg\t0x" + mem.ToString("X"), "ID, VERS, CHECK, LANGUAGES", i++);
            NewIstr("seqCHECKdata" + "\tDB\t\t0xA5, " + settings.Versione.ToString() + ", 0x00, 0x00, 0x00, 0x00, 0x" + NumeroLingua(settings.Lingua2).ToString() + NumeroLingua(settings.Lingua1).ToString() + ", 0x00, 0x00, 0x00", "", i++);

            // Each org steps past the block before it: 10 bytes of check data, then 16 of event
            // table, then 4 of table addresses. The line branch table therefore starts at Address
            // + 30.
            mem = Address + 10;
            NewIstr("\torg\t0x" + (mem).ToString("X"), "", i++);
            // The event table holds each handler's line number, 0 for none, in the order idle,
            // init, news, start, endop, release, gorest. A 0 follows, then the eight input
            // handlers, sixteen bytes in all.
            etic = "seqEVENTtable" + "\tDB";
            Istr = tabJump.LineaJumpEventoIdle.ToString();
            Istr = Istr + "," + tabJump.LineaJumpEventoInit.ToString();
            Istr = Istr + "," + tabJump.LineaJumpEventoNews.ToString();
            Istr = Istr + "," + tabJump.LineaJumpEventoStart.ToString();
            Istr = Istr + "," + tabJump.LineaJumpEventoEndOp.ToString();
            Istr = Istr + "," + tabJump.LineaJumpEventoRelease.ToString();
            Istr = Istr + "," + tabJump.LineaJumpEventoGoRest.ToString();
            Istr = Istr + ",0";
            foreach (int sj in tabJump.LineaJumpEventoInput)
            {
                if (Istr.Length > 0) Istr = Istr + ",";
                Istr = Istr + sj.ToString();
            }
            Istr = AddTestoTabulato(etic, Istr, 6);
            NewIstr(Istr, "", i++);

            mem = Address + 10 + 16;
            NewIstr("\torg\t0x" + (mem).ToString("X"), "", i++);

            // Two words giving the addresses of the text table and the menu table.
            NewIstr(AddTestoTabulato("seqADDR", "DATA\tseqTEXTtable, seqMENUtable", 4), "", i++);

            mem = Address + 10 + 16 + 4;
            NewIstr("\torg\t0x" + (mem).ToString("X"), "", i++);
            // One bra per line number, from seq001 up to the label of the last number, so entry n
            // - 1 of this table branches to the label of line n.
            Istr = "addrTabellaLineeSequenza";
            NewIstr(Istr, "", i++);
            for (int ii = 1; ii <= numLinea; ii++)
            {
                Istr = "\tbra\t\tseq" + ii.ToString("000");
                NewIstr(Istr, "", i++);
            }
            NewIstr("", "", i++);
        }
        /// <summary>
        /// One-digit language numbers written into the header byte; a language without a case gives
        /// 0.
        /// </summary>
        private int NumeroLingua(CompilerParam.enumLingua Lingua)
        {
            switch (Lingua)
            {
                case CompilerParam.enumLingua.lIT:
                    return 1;
                case CompilerParam.enumLingua.lFR:
                    return 2;
                case CompilerParam.enumLingua.lEN:
                    return 3;
                case CompilerParam.enumLingua.lES:
                    return 4;
                case CompilerParam.enumLingua.lGE:
                    return 5;
                default:
                    return 0;
            }
        }
        /// <summary>
        /// Hands out the next free offset in the value's family and advances that family's counter
        /// by the value's size. Passing the family's size setting sets eSintassi; the measure
        /// family is checked against RamRegMeasure. A value with no known family gets 0 and
        /// eSintassi.
        /// </summary>
        private int RegOffset(DatiValue Valore)
        {
            int res;
            switch (Valore.Famiglia)
            {
                case Lanvotro.ValueLevel.ConfigurationLevel:
                    res = regConf;
                    regConf = regConf + NumeroByteValore(Valore);
                    if (regConf > settings.SizeRegConfig) Errore = enumErrori.eSintassi;
                    break;
                case Lanvotro.ValueLevel.JobLevel:
                    res = regJob;
                    regJob = regJob + NumeroByteValore(Valore);
                    if (regJob > settings.SizeRegJob) Errore = enumErrori.eSintassi;
                    break;
                case Lanvotro.ValueLevel.PhaseLevel:
                    res = regPhase;
                    regPhase = regPhase + NumeroByteValore(Valore);
                    if (regPhase > settings.SizeRegPhase) Errore = enumErrori.eSintassi;
                    break;
                case Lanvotro.ValueLevel.lMeasure:
                    res = regMeasure;
                    regMeasure = regMeasure + NumeroByteValore(Valore);
                    if (regMeasure > settings.RamRegMeasure) Errore = enumErrori.eSintassi;
                    break;
                case Lanvotro.ValueLevel.lExternal:
                    res = regExtern;
                    regExtern = regExtern + NumeroByteValore(Valore);
                    if (regExtern > settings.SizeRegExternal) Errore = enumErrori.eSintassi;
                    break;
                default:
                    res = 0;
                    Errore = enumErrori.eSintassi;
                    break;
            }
            return res;
        }
        /// <summary>
        /// Builds the register symbol for a family and offset, with at least two digits, so
        /// JobLevel and 5 give seqJOB05. A family without a case gives xxxx and sets eSintassi.
        /// </summary>
        private string RegName(Lanvotro.ValueLevel Level, int Offset)
        {
            string res;
            switch (Level)
            {
                case Lanvotro.ValueLevel.ConfigurationLevel:
                    res = "seqCONF";
                    break;
                case Lanvotro.ValueLevel.JobLevel:
                    res = "seqJOB";
                    break;
                case Lanvotro.ValueLevel.PhaseLevel:
                    res = "seqPHASE";
                    break;
                case Lanvotro.ValueLevel.lMeasure:
                    res = "seqMEAS";
                    break;
                case Lanvotro.ValueLevel.lExternal:
                    res = "seqEXT";
                    break;
                default:
                    res = "xxxx";
                    Errore = enumErrori.eSintassi;
                    break;
            }
            res = res + Offset.ToString("00");
            return res;
        }
        /// <summary>
        /// Expects a text with its surrounding quotes, as AggiungiTesti stores it. It drops those
        /// quotes, writes each doubled quote as \", and quotes the result again.
        /// </summary>
        private string SistemaTesto(string TestoVB)
        {
            string res = TestoVB.Trim();
            var n = res.Length;
            res = res.Substring(1, n - 2); // tolgo le " con cui inizia e finisce il testo
            res = res.Replace("\"\"", "\\\"");
            return "\"" + res + "\"";
        }
        /// <summary>
        /// Issues the next line number and places its label, such as seq007, with the source line
        /// as comment.
        /// </summary>
        private void NewLineNumber(string Commento = "")
        {
            numLinea++;
            NewIstr("seq" + numLinea.ToString("000"), Commento);
        }
        /// <summary>
        /// Measures istr in columns, jumping to the next multiple of tabSize at each tab, and
        /// appends testo through Tabula from that column. For example seq_Pos, seven columns wide,
        /// with numTabs 5 gets four tabs, which puts the text at column 20.
        /// </summary>
        private string AddTestoTabulato(string istr, string testo, int numTabs = -1)
        {
            int lengh = 0;
            for (int i = 0; i < istr.Length; i++)
            {
                if (istr[i] == '\t')
                {
                    int tabsNow = lengh / tabSize;
                    lengh = tabsNow * tabSize + tabSize;
                }
                else
                {
                    lengh++;
                }
            }
            return istr + Tabula(lengh, testo, numTabs);
        }
        /// <summary>
        /// Appends a line, or inserts it at indice when one is given; CompletaAsm inserts with a
        /// rising indice to keep its lines in order at the top. The comment goes through Tabula's
        /// comment mode.
        /// </summary>
        private void NewIstr(string istr, string Commento = "", int indice = -1)
        {
            if (indice < 0)
            {
                asmCode.Add(AddTestoTabulato(istr, Commento));
            }
            else
            {
                asmCode.Insert(indice, AddTestoTabulato(istr, Commento));
            }
        }
        /// <summary>
        /// With numTabs below 0 it builds a comment: tabs up to column 36, a semicolon, four spaces
        /// per level and the text in upper case. Otherwise it pads with tabs to column numTabs ×
        /// tabSize, or with one space when the text is already past it. An empty Stringa gives an
        /// empty result, so a line without comment gets no semicolon.
        /// </summary>
        private string Tabula(int lengh, string Stringa, int numTabs = -1)
        {
            string str = "";
            if (Stringa.Length > 0)
            {
                int N = lengh / tabSize;

                if (numTabs < 0)
                {
                    for (int i = N; i < 9; i++) str = str + "\t";
                    str = str + "; ";
                    for (int i = 0; i < level; i++) str = str + Strings.Space(4);
                    str = str + Stringa.Trim().ToUpper();
                }
                else
                {
                    if (N < numTabs)
                    {
                        for (int i = N; i < numTabs; i++) str = str + "\t";
                    }
                    else
                    {
                        str = str + " ";
                    }
                    str = str + Stringa;
                }
            }
            return str;
        }
        /// <summary>
        /// Loads FSR numFSR with lfsr from the value's register symbol, the L one for a two-byte
        /// value; a value without a size sets eSintassi.
        /// </summary>
        private void PushAddres(int indice, int numFSR = 0)
        {
            string str;
            int lung = NumeroByteValore(Valori[indice]);
            if (lung == 1)
            {
                str = "\tlfsr\t" + numFSR.ToString() + "," + Valori[indice].RegName;
                NewIstr(str);
            }
            else if (lung == 2)
            {
                str = "\tlfsr\t" + numFSR.ToString() + "," + Valori[indice].RegName + "L";
                NewIstr(str);
            }
            else Errore = enumErrori.eSintassi;
        }
        /// <summary>
        /// Resolves a name or literal through TrovaIndice and loads it as one byte into seqV plus
        /// posParam plus L, so posParam 0 gives seqV0L.
        /// </summary>
        private void PushValue8(string nameVal, int posParam)
        {
            int indice = TrovaIndice(nameVal);
            PushValue8(indice, posParam);
        }
        private void PushValue8(int indice, int posParam)
        {
            string Reg = "V" + posParam.ToString();
            PushValue(indice, "seq" + Reg + "L");
        }
        /// <summary>
        /// Loads a name or literal into the L and H registers of parameter posParam, such as seqV2L
        /// and seqV2H.
        /// </summary>
        private void PushValue16(string nameVal, int posParam)
        {
            string Reg = "V" + posParam.ToString();
            int indice = TrovaIndice(nameVal);
            PushValue(indice, "seq" + Reg + "L", "seq" + Reg + "H");
        }
        private void PushValue16(int indice, int posParam)
        {
            string Reg = "V" + posParam.ToString();
            PushValue(indice, "seq" + Reg + "L", "seq" + Reg + "H");
        }
        /// <summary>
        /// Emits code that copies a value to destL and destH, or to W when destL is empty. A
        /// one-byte value given a destH also gets a clrf of it. A two-byte value needs both
        /// destinations, and a value without a size sets eSintassi.
        /// </summary>
        private void PushValue(int indice, string destL = "", string destH = "")
        {
            string istr;
            DatiValue val = Valori[indice];

            // Both constant kinds load as immediates from their RegName symbol with movlw, using
            // low and high for two bytes; other values are copied with movff from their register
            // or from its L and H registers.
            if ((val.Define == enumDefineType.dtTEMPCONST) || (val.Define == enumDefineType.dtCOSTANTE))
            {
                if (NumeroByteValore(val) == 1)
                {
                    istr = "\tmovlw\t" + val.RegName;
                    NewIstr(istr);
                    if (destL != "")
                    {
                        istr = "\tmovwf\t" + destL;
                        NewIstr(istr);
                        if (destH != "")
                        {
                            istr = "\tclrf\t" + destH;
                            NewIstr(istr);
                        }
                    }

                }
                else if (NumeroByteValore(val) == 2)
                {
                    if ((destL == "") || (destH == ""))
                    {
                        Errore = enumErrori.eSintassi;
                    }
                    else
                    {
                        istr = "\tmovlw\tlow " + val.RegName;
                        NewIstr(istr);
                        istr = "\tmovwf\t" + destL;
                        NewIstr(istr);
                        istr = "\tmovlw\thigh " + val.RegName;
                        NewIstr(istr);
                        istr = "\tmovwf\t" + destH;
                        NewIstr(istr);
                    }
                }
                else Errore = enumErrori.eSintassi;
            }
            else
            {
                if (NumeroByteValore(val) == 1)
                {
                    if (destL == "")
                    {
                        istr = "\tmovff\t" + val.RegName + ",WREG";
                        NewIstr(istr);
                    }
                    else
                    {
                        istr = "\tmovff\t" + val.RegName + "," + destL;
                        NewIstr(istr);
                        if (destH != "")
                        {
                            istr = "\tclrf\t" + destH;
                            NewIstr(istr);
                        }
                    }
                }
                else if (NumeroByteValore(val) == 2)
                {
                    if ((destL == "") || (destH == ""))
                    {
                        Errore = enumErrori.eSintassi;
                    }
                    else
                    {
                        istr = "\tmovff\t" + val.RegName + "L," + destL;
                        NewIstr(istr);
                        istr = "\tmovff\t" + val.RegName + "H," + destH;
                        NewIstr(istr);
                    }
                }
                else Errore = enumErrori.eSintassi;


            }
        }
        /// <summary>
        /// DatiValue is a struct, so the copy read from the list is changed and written back;
        /// assigning a field of Valori[Indice] directly would not compile.
        /// </summary>
        private void CambiaOffsetValore(int Indice, int Offset)
        {
            DatiValue val = Valori[Indice];
            val.Offset = Offset;
            Valori[Indice] = val;
        }
        /// <summary>
        /// Renames both versions of text pair Indice, at positions 2·Indice and 2·Indice + 1, to
        /// Nome_L1 and Nome_L2, writing the struct copies back.
        /// </summary>
        private void CambiaNomeTesto(int Indice, string Nome)
        {
            DatiText tl1 = TextList[Indice * 2];
            DatiText tl2 = TextList[Indice * 2 + 1];
            tl1.Name = Nome + "_L1";
            tl2.Name = Nome + "_L2";
            TextList[Indice * 2] = tl1;
            TextList[Indice * 2 + 1] = tl2;
        }

        /// <summary>
        /// Reads the listing line by line and dispatches on the second word: an instruction
        /// mnemonic, or one of ORG, DB, EQU and DATA, which CodiceBinarioIstruzione does not know.
        /// With estraiIndirizzi true it records labels and writes placeholder bytes; with false it
        /// writes the real bytes. When every operand resolves, both passes advance Address by the
        /// same amounts, so first-pass label positions stay valid in the second.
        /// </summary>
        private void CreateHex(bool estraiIndirizzi)
        {
            Address = 0;
            DatiValue v;
            string NomeEtichetta;

            for (int i = 0; i < asmCode.Count; i++)
            {
                // Splitting on ; drops the comment. A text containing ; is cut here as well, which
                // is why DB lines are read again whole by DatiDB.
                string[] Riga = asmCode[i].Split(';');
                string istr = Riga[0];
                istr = istr.Replace('\t', ' ');
                istr = istr.TrimEnd(null);
                if (istr.Length > 0)
                {
                    while (istr.IndexOf("  ") >= 0) istr = istr.Replace("  ", " ");
                    string[] Parole = istr.Split(' ');

                    if (Parole.GetLength(0) > 0)
                    {
                        for (int j = 0; j < Parole.GetLength(0); j++) Parole[j] = Parole[j].Trim();

                        // Labels start in column 0 and instruction lines start with a tab. Once
                        // tabs become spaces and the line is split on spaces, an instruction line
                        // has an empty first word, so only label lines pass this test. An equate
                        // names its value, and defines no symbol when that value is a controller
                        // register that the listing doesn't define.
                        bool equ = (Parole.GetLength(0) > 2) && (Parole[1].ToUpper() == "EQU");
                        int valore = Address;
                        if ((Parole[0].Length > 0) && (estraiIndirizzi == true) && (!equ || TryGetConst(Parole[2], out valore)))
                        {
                            NomeEtichetta = Parole[0].Trim();
                            if (TrovaIndiceValore(NomeEtichetta) >= 0) Errore = enumErrori.eLabelDuplicate;
                            v = new DatiValue();
                            v.UserName = NomeEtichetta;
                            v.Define = enumDefineType.dtCOSTANTE;
                            v.Type = Lanvotro.ValueType.Int;
                            // A label's value is its byte offset in Hex at the point it appears;
                            // an equate's is the value it names.
                            v.Value = valore;
                            v.FlagBit = 0;
                            v.Famiglia = Lanvotro.ValueLevel.JobLevel;
                            Valori.Add(v);
                        }

                        if (Parole.GetLength(0) > 1)
                        {
                            // The mnemonic is the second word; a line holding just a label has
                            // none and writes no bytes.
                            InfoIstr InfoIstruction = CodiceBinarioIstruzione(Parole[1].ToUpper());

                            if (InfoIstruction.Tipo != enumInstruction.iNone)
                            {
                                if (estraiIndirizzi == true)
                                {
                                    // The placeholder has the instruction's final length: two
                                    // bytes for a 16-character mask, four for a 32-character one.
                                    if (InfoIstruction.bitmask.Length == 16)
                                    {
                                        Hex[Address++] = 0xFF;
                                        Hex[Address++] = 0xFF;
                                    }
                                    if (InfoIstruction.bitmask.Length == 32)
                                    {
                                        Hex[Address++] = 0xFF;
                                        Hex[Address++] = 0xFF;
                                        Hex[Address++] = 0xFF;
                                        Hex[Address++] = 0xFF;
                                    }
                                }
                                else
                                {
                                    if (CompletaCodice(ref InfoIstruction, Parole, 2))
                                    {
                                        // BitConverter gives the low byte first. For a two-word
                                        // instruction the upper half holds the second word, whose
                                        // mask starts with 1111 and so is not 0, and all four
                                        // bytes are written. A one-word instruction has an upper
                                        // half of 0 and writes two.
                                        byte[] byteCodice = BitConverter.GetBytes(InfoIstruction.codice);
                                        Hex[Address++] = byteCodice[0];
                                        Hex[Address++] = byteCodice[1];
                                        if ((byteCodice[2] != 0) || (byteCodice[3] != 0))
                                        {
                                            Hex[Address++] = byteCodice[2];
                                            Hex[Address++] = byteCodice[3];
                                        }
                                    }
                                    else
                                    {
                                        Errore = enumErrori.eNoParam;
                                    }
                                }
                            }
                            else
                            {
                                switch (Parole[1].ToUpper())
                                {
                                    // ORG and EQU write no bytes and leave Address as it is.
                                    case "ORG":
                                        break;
                                    case "DB":
                                        // n marks the start of the DB data so that an odd byte
                                        // count can be padded with 0xFF; three bytes become four.
                                        int n = Address;
                                        foreach (string dato in DatiDB(asmCode[i]))
                                        {
                                            // A quoted text is written as its characters.
                                            if (dato.StartsWith("\""))
                                            {
                                                foreach (char c in dato.Substring(1, dato.Length - 2)) Hex[Address++] = (byte)c;
                                            }
                                            else CodeByte(Address, dato, estraiIndirizzi);
                                        }
                                        if (((Address - n) & 0x01) != 0) Hex[Address++] = 0xFF;
                                        break;
                                    case "EQU":
                                        break;
                                    case "DATA":
                                        // Each comma-separated DATA item is one 16-bit word, low
                                        // byte first.
                                        string[] dati = EstraiDati(Parole, 2);
                                        int j = 0;
                                        while (j < dati.GetLength(0))
                                        {
                                            CodeData16(Address, dati[j], estraiIndirizzi);
                                            j++;
                                        }
                                        break;
                                    default:
                                        // Any other second word sets eSintassi, so each mnemonic
                                        // the code generator emits must be listed in
                                        // CodiceBinarioIstruzione.
                                        Errore = enumErrori.eSintassi;
                                        break;
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Joins the words from Start without spaces and splits the result on commas, so the words
        /// a, and b give the items a and b. Blanks inside an item are lost, which is why DB texts
        /// go through DatiDB.
        /// </summary>
        private string[] EstraiDati(string[] Parole, int Start)
        {
            string Frase = "";
            for (int i = Start; i < Parole.GetLength(0); i++)
            {
                Frase = Frase + Parole[i].Trim();
            }
            return Frase.Split(',');

        }
        /// <summary>
        /// The items after DB, read from the listing line itself so that a quoted text keeps its
        /// blanks, commas and semicolons. A text stays quoted, with each \" turned into ".
        /// </summary>
        private List<string> DatiDB(string Linea)
        {
            List<string> dati = new List<string>();
            string Frase = System.Text.RegularExpressions.Regex.Match(Linea, @"^\S*\s+DB\s+(.*)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Groups[1].Value;
            string item = "";
            bool testo = false;
            for (int k = 0; k < Frase.Length; k++)
            {
                char c = Frase[k];
                // Inside a text, a backslash takes the next character as it is, so \" adds a quote
                // without ending the text. Outside a text, a ; starts the comment and ends the
                // items.
                if (testo && (c == '\\') && (k + 1 < Frase.Length)) c = Frase[++k];
                else if (c == '"') testo = !testo;
                else if (!testo && (c == ';')) break;
                if (!testo && (c == ','))
                {
                    dati.Add(item.Trim());
                    item = "";
                }
                else item += c;
            }
            dati.Add(item.Trim());
            return dati;
        }
        /// <summary>
        /// Resolves one DB item to a byte at the current Address and advances it. In the first pass
        /// an item that does not resolve yet, such as a label defined further down, is written as
        /// 0xFF to keep the length; in the second pass it sets eSintassi.
        /// </summary>
        private int CodeByte(int address, string Text, bool ignore)
        {
            bool ok = TryGetConst(Text, out int Num, 8);
            if (!ok) if (ignore == true)
                {
                    Num = 0xFF;
                    ok = true;
                }
            if (ok)
                Hex[Address++] = Num;
            else
                Errore = enumErrori.eSintassi;
            return 1;
        }
        /// <summary>
        /// Writes one DATA item as two bytes, low first, at the current Address. In the first pass
        /// an unresolved item becomes 0xFF, 0x00, which keeps the two-byte length; in the second
        /// pass it sets eSintassi.
        /// </summary>
        private int CodeData16(int start, string Text, bool ignore)
        {
            bool ok = TryGetConst(Text, out int Num, 16);
            if (!ok) if (ignore == true)
                {
                    Num = 0xFF;
                    ok = true;
                }
            if (ok)
            {
                byte[] b = BitConverter.GetBytes(Num);
                Hex[Address++] = b[0];
                Hex[Address++] = b[1];
            }
            else
                Errore = enumErrori.eSintassi;

            return 2;

        }
        /// <summary>
        /// Encoding family of a mnemonic. CompletaCodice fills operand fields for branches,
        /// literals, byte operations without a destination bit, movff and lfsr, and returns false
        /// for the other kinds.
        /// </summary>
        private enum enumInstruction
        {
            iNone,
            iByteWithDest,
            iByteWithoutDest,
            iByteToByte,
            iBankOriented,
            iFSR,
            iLiteral,
            iBitOriented,
            iCall,
            iReturn,
            iGoto,
            iBranchLong,
            iBrachShort,
            iWithoutParam
        }
        /// <summary>
        /// One mnemonic's encoding. Tipo says how to read the operands, and bitmask spells the
        /// instruction with letters for operand fields, 16 or 32 characters once underscores go.
        /// codice is the encoded result, with the first program word in its low 16 bits.
        /// </summary>
        private struct InfoIstr
        {
            public UInt32 codice;
            public enumInstruction Tipo;
            public string bitmask;
        };

        /// <summary>
        /// Looks up an upper-cased mnemonic. Each mask spells the instruction's bits, high bit
        /// first, with letters marking the operand fields CompletaCodice fills. An unknown word
        /// gives iNone, which CreateHex takes as a directive.
        /// </summary>
        private InfoIstr CodiceBinarioIstruzione(string Instruction)
        {
            InfoIstr dest = new InfoIstr();
            switch (Instruction)
            {
                case "ADDWF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0010_01da_ffff_ffff"; break;
                case "ADDWFC":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0010_00da_ffff_ffff"; break;
                case "ANDWF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0001_01da_ffff_ffff"; break;
                case "CLRF":
                    dest.Tipo = enumInstruction.iByteWithoutDest;
                    dest.bitmask = "0110_101a_ffff_ffff"; break;
                case "COMF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0001_11da_ffff_ffff"; break;
                case "CPFSEQ":
                    dest.Tipo = enumInstruction.iByteWithoutDest;
                    dest.bitmask = "0110_001a_ffff_ffff"; break;
                case "CPFSGT":
                    dest.Tipo = enumInstruction.iByteWithoutDest;
                    dest.bitmask = "0110_010a_ffff_ffff"; break;
                case "CPFSLT":
                    dest.Tipo = enumInstruction.iByteWithoutDest;
                    dest.bitmask = "0110_000a_ffff_ffff"; break;
                case "DECF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0000_01da_ffff_ffff"; break;
                case "DECFSZ":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0010_11da_ffff_ffff"; break;
                case "DCFSNZ":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0100_11da_ffff_ffff"; break;
                case "INCF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0010_10da_ffff_ffff"; break;
                case "INCFSZ":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0011_11da_ffff_ffff"; break;
                case "INFSNZ":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0100_10da_ffff_ffff"; break;
                case "IORWF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0001_00da_ffff_ffff"; break;
                case "MOVF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0101_00da_ffff_ffff"; break;
                case "MOVFF":
                    dest.Tipo = enumInstruction.iByteToByte;
                    dest.bitmask = "1111_ffff_ffff_ffff_1100_ffff_ffff_ffff"; break;
                case "MOVWF":
                    dest.Tipo = enumInstruction.iByteWithoutDest;
                    dest.bitmask = "0110_111a_ffff_ffff"; break;
                case "MULWF":
                    dest.Tipo = enumInstruction.iByteWithoutDest;
                    dest.bitmask = "0000_001a_ffff_ffff"; break;
                case "NEGF":
                    dest.Tipo = enumInstruction.iByteWithoutDest;
                    dest.bitmask = "0110_110a_ffff_ffff"; break;
                case "RLCF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0011_01da_ffff_ffff"; break;
                case "RLNCF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0100_01da_ffff_ffff"; break;
                case "RRCF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0011_00da_ffff_ffff"; break;
                case "RRNCF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0100_00da_ffff_ffff"; break;
                case "SETF":
                    dest.Tipo = enumInstruction.iByteWithoutDest;
                    dest.bitmask = "0110_100a_ffff_ffff"; break;
                case "SUBFWB":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0101_01da_ffff_ffff"; break;
                case "SUBWF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0101_11da_ffff_ffff"; break;
                case "SUBWFB":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0101_10da_ffff_ffff"; break;
                case "SWAPF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0011_10da_ffff_ffff"; break;
                case "TSTFSZ":
                    dest.Tipo = enumInstruction.iByteWithoutDest;
                    dest.bitmask = "0110_011a_ffff_ffff"; break;
                case "XORWF":
                    dest.Tipo = enumInstruction.iByteWithDest;
                    dest.bitmask = "0001_10da_ffff_ffff"; break;
                case "BCF":
                    dest.Tipo = enumInstruction.iBitOriented;
                    dest.bitmask = "1001_bbba_ffff_ffff"; break;
                case "BSF":
                    dest.Tipo = enumInstruction.iBitOriented;
                    dest.bitmask = "1000_bbba_ffff_ffff"; break;
                case "BTFSC":
                    dest.Tipo = enumInstruction.iBitOriented;
                    dest.bitmask = "1011_bbba_ffff_ffff"; break;
                case "BTFSS":
                    dest.Tipo = enumInstruction.iBitOriented;
                    dest.bitmask = "1010_bbba_ffff_ffff"; break;
                case "BTG":
                    dest.Tipo = enumInstruction.iBitOriented;
                    dest.bitmask = "0111_bbba_ffff_ffff"; break;
                case "BC":
                    dest.Tipo = enumInstruction.iBrachShort;
                    dest.bitmask = "1110_0010_nnnn_nnnn"; break;
                case "BN":
                    dest.Tipo = enumInstruction.iBrachShort;
                    dest.bitmask = "1110_0110_nnnn_nnnn"; break;
                case "BNC":
                    dest.Tipo = enumInstruction.iBrachShort;
                    dest.bitmask = "1110_0011_nnnn_nnnn"; break;
                case "BNN":
                    dest.Tipo = enumInstruction.iBrachShort;
                    dest.bitmask = "1110_0111_nnnn_nnnn"; break;
                case "BNOV":
                    dest.Tipo = enumInstruction.iBrachShort;
                    dest.bitmask = "1110_0101_nnnn_nnnn"; break;
                case "BNZ":
                    dest.Tipo = enumInstruction.iBrachShort;
                    dest.bitmask = "1110_0001_nnnn_nnnn"; break;
                case "BOV":
                    dest.Tipo = enumInstruction.iBrachShort;
                    dest.bitmask = "1110_0100_nnnn_nnnn"; break;
                case "BRA":
                    dest.Tipo = enumInstruction.iBranchLong;
                    dest.bitmask = "1101_0nnn_nnnn_nnnn"; break;
                case "BZ":
                    dest.Tipo = enumInstruction.iBrachShort;
                    dest.bitmask = "1110_0000_nnnn_nnnn"; break;
                case "CALL":
                    dest.Tipo = enumInstruction.iCall;
                    dest.bitmask = "1111_kkkk_kkkk_kkkk_1110_110s_kkkk_kkkk"; break;
                case "CLRWDT":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_0100"; break;
                case "DAW":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_0111"; break;
                case "GOTO":
                    dest.Tipo = enumInstruction.iGoto;
                    dest.bitmask = "1111_kkkk_kkkk_kkkk_1110_1111_kkkk_kkkk"; break;
                case "NOP":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_0000"; break;
                case "POP":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_0110"; break;
                case "PUSH":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_0101"; break;
                case "RCALL":
                    dest.Tipo = enumInstruction.iBranchLong;
                    dest.bitmask = "1101_1nnn_nnnn_nnnn"; break;
                case "RESET":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_1111_1111"; break;
                case "RETFIE":
                    dest.Tipo = enumInstruction.iReturn;
                    dest.bitmask = "0000_0000_0001_000s"; break;
                case "RETLW":
                    dest.Tipo = enumInstruction.iLiteral;
                    dest.bitmask = "0000_1100_kkkk_kkkk"; break;
                case "RETURN":
                    dest.Tipo = enumInstruction.iReturn;
                    dest.bitmask = "0000_0000_0001_001s"; break;
                case "SLEEP":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_0011"; break;
                case "ADDLW":
                    dest.Tipo = enumInstruction.iLiteral;
                    dest.bitmask = "0000_1111_kkkk_kkkk"; break;
                case "ANDLW":
                    dest.Tipo = enumInstruction.iLiteral;
                    dest.bitmask = "0000_1011_kkkk_kkkk"; break;
                case "IORLW":
                    dest.Tipo = enumInstruction.iLiteral;
                    dest.bitmask = "0000_1001_kkkk_kkkk"; break;
                case "LFSR":
                    dest.Tipo = enumInstruction.iFSR;
                    dest.bitmask = "1111_0000_kkkk_kkkk_1110_1110_00ff_kkkk"; break;
                case "MOVLB":
                    dest.Tipo = enumInstruction.iBankOriented;
                    dest.bitmask = "0000_0001_0000_kkkk"; break;
                case "MOVLW":
                    dest.Tipo = enumInstruction.iLiteral;
                    dest.bitmask = "0000_1110_kkkk_kkkk"; break;
                case "MULLW":
                    dest.Tipo = enumInstruction.iLiteral;
                    dest.bitmask = "0000_1101_kkkk_kkkk"; break;
                case "SUBLW":
                    dest.Tipo = enumInstruction.iLiteral;
                    dest.bitmask = "0000_1000_kkkk_kkkk"; break;
                case "XORLW":
                    dest.Tipo = enumInstruction.iLiteral;
                    dest.bitmask = "0000_1010_kkkk_kkkk"; break;
                case "TBLRD*":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_1000"; break;
                case "TBLRD*+":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_1001"; break;
                case "TBLRD*-":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_1010"; break;
                case "TBLRD+*":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_1011"; break;
                case "TBLWT*":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_1100"; break;
                case "TBLWT*+":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_1101"; break;
                case "TBLWT*-":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_1110"; break;
                case "TBLWT+*":
                    dest.Tipo = enumInstruction.iWithoutParam;
                    dest.bitmask = "0000_0000_0000_1111"; break;
                default:
                    dest.Tipo = enumInstruction.iNone;
                    dest.bitmask = "1111_1111_1111_1111";
                    break;
            }
            // Removing underscores leaves 16 characters for a one-word instruction and 32 for a
            // two-word one; CreateHex sizes its placeholders by that length.
            dest.bitmask = dest.bitmask.Replace("_", "");
            dest.bitmask = dest.bitmask.Replace(" ", "");
            return dest;
        }
        /// <summary>
        /// Encodes one instruction from its mask: each letter field is filled from the operands,
        /// each resolved with TryGetConst at its field's width. A symbol defined outside the listing
        /// (a controller register or routine) leaves its field 0. A branch's offset counts words
        /// from the next instruction to the label.
        /// </summary>
        private bool CompletaCodice(ref InfoIstr Istr, string[] Param, int Start = 0)
        {
            bool ok, esterno;
            UInt32 Num = 0, Num2 = 0;

            // A 16-character mask leaves maskword2 empty; a 32-character mask splits into its two
            // words, and its last 16 characters are the first program word. The fields are filled
            // with the first program word first, where the high bits of a split field lie.
            string maskword = Istr.bitmask.Substring(0, 16);
            string maskword2 = Istr.bitmask.Substring(16);
            string m = maskword2 + maskword;
            string[] op = EstraiDati(Param, Start);

            switch (Istr.Tipo)
            {
                case enumInstruction.iBranchLong:
                case enumInstruction.iBrachShort:
                    // Example: a branch at byte 100 to a label at byte 140 gives (140 - 102) / 2 =
                    // 19. A label at 96 gives -3, which Campo writes in two's complement, 11111101
                    // in a short branch's eight bits. A target defined outside the listing encodes
                    // 0.
                    ok = Operando(op[0], 11, out Num, out esterno);
                    int salto = esterno ? 0 : ((int)Num - (Address + 2)) / 2;
                    int limite = (Istr.Tipo == enumInstruction.iBranchLong) ? 1024 : 128;
                    // The offset must fit as a signed number: -1024 to 1023 words for bra and
                    // rcall, -128 to 127 for the short branches.
                    ok = ok && (salto >= -limite) && (salto < limite);
                    m = Campo(m, 'n', (UInt32)salto);
                    break;
                case enumInstruction.iLiteral:
                    // "low X" and "high X" take a byte of the 16-bit X.
                    int parte = Array.IndexOf(new[] { "LOW", "HIGH" }, Param[Start].ToUpper());
                    if (parte >= 0) ok = Operando(Param[Start + 1], 16, out Num, out esterno);
                    else ok = Operando(op[0], 8, out Num, out esterno);
                    m = Campo(m, 'k', Num >> (8 * Math.Max(parte, 0)));
                    break;
                case enumInstruction.iByteWithoutDest:
                    // The second operand, when given, is the a bit; without it the bit is 0.
                    ok = Operando(op[0], 8, out Num, out esterno);
                    if (op.Length > 1) ok = ok && Operando(op[1], 1, out Num2, out esterno);
                    m = Campo(Campo(m, 'f', Num), 'a', Num2);
                    break;
                case enumInstruction.iByteToByte:
                    // movff source,destination: the source in the first word, 12 bits each.
                    ok = (op.Length == 2) && Operando(op[0], 12, out Num, out esterno) && Operando(op[1], 12, out Num2, out esterno);
                    // Shifting the source by twelve places it in the f field of the first program
                    // word, and the destination fills the f field of the second.
                    m = Campo(m, 'f', (Num << 12) | Num2);
                    break;
                case enumInstruction.iFSR:
                    // lfsr n,k: n selects the FSR in two bits and k is a 12-bit address, whose top
                    // four bits fall in the first program word and low eight in the second.
                    ok = (op.Length == 2) && Operando(op[0], 2, out Num, out esterno) && Operando(op[1], 12, out Num2, out esterno);
                    m = Campo(Campo(m, 'f', Num), 'k', Num2);
                    break;
                default:
                    ok = false;
                    break;
            }
            // A kind not encoded here keeps letters in its mask, which Bin can't read.
            if (ok) Istr.codice = Bin(m.Substring(maskword2.Length) + m.Substring(0, maskword2.Length));
            return ok;
        }
        /// <summary>
        /// Resolves an operand for a field of bits bits. A name that the listing doesn't define and
        /// that is no number is a symbol of the controller: it gives 0 and sets esterno.
        /// </summary>
        private bool Operando(string Text, int bits, out UInt32 Num, out bool esterno)
        {
            esterno = false;
            if (TryGetConst(Text, out Num, bits)) return true;
            Text = Text.Trim();
            esterno = (Text.Length > 0) && !char.IsDigit(Text[0]) && (TrovaIndiceValore(Text) < 0);
            return esterno;
        }
        /// <summary>
        /// Writes the low bits of Num into the positions of letter, the last position taking bit 0.
        /// </summary>
        private string Campo(string mask, char letter, UInt32 Num)
        {
            char[] c = mask.ToCharArray();
            // For example the n field of a bz with offset 19 becomes 00010011.
            for (int i = c.Length - 1; i >= 0; i--)
            {
                if (c[i] == letter)
                {
                    c[i] = ((Num & 1) != 0) ? '1' : '0';
                    Num >>= 1;
                }
            }
            return new string(c);
        }
        private int MemoryControl(int OPcode, int Literal, bool ToFileRegister, bool AccessBSR, int FileAddress, int BitNumber)
        {
            return 0x0fff;
        }

        /// <summary>
        /// Reads a string of 0 and 1 as a binary number, first character highest; a letter left in
        /// it makes Convert.ToUInt32 throw FormatException.
        /// </summary>
        private UInt32 Bin(string Binario)
        {
            string s = Binario.Replace("_", "");
            s = s.Replace(" ", "");
            return Convert.ToUInt32(s, 2);
        }
        /// <summary>
        /// Same as the UInt32 form, with the result cast to int.
        /// </summary>
        private bool TryGetConst(string Text, out Int32 Num, int maxbitsize = 32)
        {
            UInt32 N;
            bool ok = TryGetConst(Text, out N, maxbitsize);
            Num = (Int32)N;
            return ok;
        }

        /// <summary>
        /// Resolves a declared constant, a 0x hex literal or a decimal literal, and checks that it
        /// fits in maxbitsize unsigned bits. A constant gives its Value rounded; a variable or
        /// system name gives false and 0. So 0x1F with 8 bits gives 31, and 300 with 8 bits gives
        /// false. Bad hex digits make Convert.ToUInt32 throw FormatException.
        /// </summary>
        private bool TryGetConst(string Text, out UInt32 Num, int maxbitsize = 32)
        {
            bool ok;
            // max is the largest unsigned value in maxbitsize bits, 255 for 8.
            UInt32 max = (UInt32)(Math.Pow(2, maxbitsize) - 1.0);
            int min = (int)-((max + 1) / 2);
            Text = Text.Trim();
            int Indice = TrovaIndiceValore(Text);
            if (Indice < 0)
            {
                if (Text.IndexOf("0x") == 0)
                {
                    Num = Convert.ToUInt32(Text.Substring(2), 16);
                    ok = true;
                }
                else
                {
                    ok = UInt32.TryParse(Text, out Num);

                }
            }
            else
            {
                DatiValue Val = Valori[Indice];
                ok = Val.IsCostante;
                if (Val.IsCostante)
                {
                    Num = Convert.ToUInt32(Math.Round(Val.Value));
                }
                else
                {
                    Num = 0;
                }
            }
            if (ok) if (Num > max) ok = false;
            if (ok) if (Num < min) ok = false;
            return ok;
        }
        /// <summary>
        /// Position of the earliest marker of any language at or after Start, or -1 when there is
        /// none.
        /// </summary>
        private int indexLingua(int Start, string Testo)
        {
            int res = -1;
            int i;
            foreach (CompilerParam.enumLingua L in Enum.GetValues(typeof(CompilerParam.enumLingua)))
            {
                i = indexLingua(Start, Testo, L);
                if (i >= 0)
                {
                    if (res < 0)
                    {
                        res = i;
                    }
                    else
                    {
                        if (res > i) res = i;
                    }
                }
            }
            return res;
        }
        /// <summary>
        /// Position from Start of one language's marker, such as {EN:}, or -1.
        /// </summary>
        private int indexLingua(int Start, string Testo, CompilerParam.enumLingua L)
        {
            return Testo.IndexOf("{" + IDLingua(L) + ":}", Start);
        }
        /// <summary>
        /// Two-letter marker ID of a language; a language without a case gives an empty ID.
        /// </summary>
        private string IDLingua(CompilerParam.enumLingua Lingua)
        {
            string sRes = "";
            switch (Lingua)
            {
                case CompilerParam.enumLingua.lIT:
                    sRes = "IT";
                    break;
                case CompilerParam.enumLingua.lEN:
                    sRes = "EN";
                    break;
                case CompilerParam.enumLingua.lES:
                    sRes = "ES";
                    break;
                case CompilerParam.enumLingua.lFR:
                    sRes = "FR";
                    break;

            }
            return sRes;
        }
        /// <summary>
        /// Storage size of a value in bytes: two for Position, Force and Speed, one for Timer and
        /// List, zero for every other type. Callers take zero as no storage and either skip the
        /// value or set an error.
        /// </summary>
        private int NumeroByteValore(DatiValue Valore)
        {
            switch (Valore.Type)
            {
                case Lanvotro.ValueType.Position:
                case Lanvotro.ValueType.Force:
                case Lanvotro.ValueType.Speed: return 2;
                case Lanvotro.ValueType.Timer:
                case Lanvotro.ValueType.List: return 1;
                case Lanvotro.ValueType.Supplementary: break;
                default: break;
            }
            return 0;
        }
        /// <summary>
        /// The offset written in a variable's menu record. Configuration values keep their offset,
        /// and job and phase values are shifted by OffsetRegJob or OffsetRegPhase. Any other family
        /// sets eSintassi and gives 0.
        /// </summary>
        private int TrueOffset(DatiValue Valore)
        {
            switch(Valore.Famiglia)
            {
                case Lanvotro.ValueLevel.ConfigurationLevel: return Valore.Offset;
                case Lanvotro.ValueLevel.JobLevel: return Valore.Offset + settings.OffsetRegJob;
                case Lanvotro.ValueLevel.PhaseLevel: return Valore.Offset + settings.OffsetRegPhase;
                default:break;
            }
            Errore = enumErrori.eSintassi;
            return 0;
        }
    }
}
