namespace ClassLibrary2
{
    /// <summary>
    /// Settings that Compiler.Compile and SaveAsm take.
    /// </summary>
    public class CompilerParam
    {
        public enum enumLingua { lIT, lFR, lEN, lES, lGE }

        /// <summary>
        /// Address of the sequence header in the listing.
        /// </summary>
        public int FirstAdrress = 0x4000;
        /// <summary>
        /// Address of the controller's sequence routines (SEQ_EXE_FUN and the following ones);
        /// it must fit an 11-bit branch.
        /// </summary>
        public int FirstAdrressSub = 0x100;
        public int Versione = 1;
        public enumLingua Lingua1 = enumLingua.lIT;
        public enumLingua Lingua2 = enumLingua.lEN;
        /// <summary>
        /// Size in bytes of each register area.
        /// </summary>
        public int SizeRegConfig = 32;
        public int SizeRegJob = 32;
        public int SizeRegPhase = 32;
        public int SizeRegExternal = 16;
        public int RamRegMeasure = 16;
        /// <summary>
        /// Where the job and phase areas start, as the menu sees them.
        /// </summary>
        public int OffsetRegJob = 32;
        public int OffsetRegPhase = 64;
        /// <summary>
        /// Decimals kept when a constant of each kind is scaled to an integer.
        /// </summary>
        public int decimalsForce = 1;
        public int decimalsPosition = 2;
        public int decimalsSpeed = 1;
        public int decimalsTimer = 1;
    }
}
