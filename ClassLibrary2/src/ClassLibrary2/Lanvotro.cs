namespace Lanvotro
{
    /// <summary>
    /// Kind of a sequence value; the number is written in each menu record.
    /// </summary>
    public enum ValueType { Int, Position, Force, Speed, Timer, List, ListItem, Option, tINPUT, tOUTPUT, tTEXT, tSEQUENCE, tSIGNED, Supplementary, tNULL }

    /// <summary>
    /// Register family of a parameter; the number is written in each menu record.
    /// </summary>
    public enum ValueLevel { ConfigurationLevel, JobLevel, PhaseLevel, lMeasure, lExternal, lNone }

    public enum Password { NoPassword, pUser, pMaintenance, EditJobPassword, ConfigurationPassword, CalibrationPassword }
}
