namespace ArcHydroGW.ArcHydro.Import
{
    /// <summary>
    /// What the wizard's second page writes to Ewizdialogout.OutputType: points into a feature
    /// layer, or rows into a table.
    /// </summary>
    internal static class eWizOptTypes
    {
        public const int WizOptTypesWells = 0;
        public const int WizOptTypesRecords = 1;
    }

    /// <summary>
    /// Values of EWizTextOpts.qualifier (the qualifier box's index): none, double quote, single
    /// quote.
    /// </summary>
    internal static class TextQualifier
    {
        public const int None = 0;
        public const int DoubleQuote = 1;
        public const int SingleQuote = 2;
    }

    /// <summary>
    /// Values of EWizTextOpts.delimtype: line-delimited text splits on delimiter characters
    /// (EWizTextOpts.DelimitType.DELIMIT), fixed text at column positions.
    /// </summary>
    internal static class EWizTextOpts_delimtype
    {
        public const int olLine_ot = (int)EWizTextOpts.DelimitType.DELIMIT;
        public const int olFixed_ot = (int)EWizTextOpts.DelimitType.FIX;
    }

    /// <summary>
    /// Starting sets of EWizTextOpts.delimflags, in the wizard's delimiter bits (space 0x01, tab
    /// 0x02, semicolon 0x04, comma 0x08, other 0x10). Lines always end at CR/LF, which adds no
    /// column delimiter; white space is space and tab; a CSV file adds the comma.
    /// </summary>
    internal static class EWizTextOpts_delimflags
    {
        public const int DELIMFLAGS_CRLF = 0x00;
        public const int DELIMFLAGS_WHITESPACE = 0x01 | 0x02;
        public const int DELIMFLAGS_CSVFILE = 0x08;
    }
}
