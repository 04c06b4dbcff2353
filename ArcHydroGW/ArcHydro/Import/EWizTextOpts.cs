/*
 * Splits lines of an imported text file into columns, either at the enabled delimiter characters
 * or at fixed character positions. ReadColumn takes one column off the front of a working copy of
 * a line on each call. It tests characters with CharIsDelimiter against the delimiter bits and the
 * quote state. NumberOfImportColumns samples lines from a stream and calls ReadColumn until no
 * line yields another column, which gives the column count. The caller sets the public fields
 * before parsing, and every call reads them.
 */
using System;
using System.Collections;
using ArcHydroGW.Utilities;

namespace ArcHydroGW.ArcHydro.Import
{
/// <summary>
/// Summary description for EWizTextOpts.
/// </summary>
internal class EWizTextOpts
{
	#region Variables

	public enum DelimitType
	{
		DELIMIT = 0, 
		FIX = 1, 		
	}

	/// <summary>
	/// Bit flags OR-ed into delimflags; 0x0A, for example, enables tab and comma.
	/// </summary>
	private const int DELIMSPACE = 0x01;  // Space is a delimiter
	private const int DELIMTAB = 0x02;  // Tab is a delimiter
	private const int DELIMSEMI = 0x04;  // Semicolon is a delimiter
	private const int DELIMCOMMA = 0x08;  // Comma is a delimiter
	private const int DELIMOTHER = 0x010; // Other is a delimiter

	public bool consecdelim;  // Treat consecutive delimiters as one
	public bool skipleading;  // Skip leading white space
	public bool headerrow;	// new - controls whether to include the column header info or not
	public bool nodata;		 // New - contols wheher your grid can contain (no data values) or not
	public double nodatavalue;	// New - if you have no data values this controls which value is used for missing values

	public int delimtype;       // Type of delimit characters
	public int numlines;        // Lines in file 
	public int firstrow;        // The first row to parse
	public int currline;        // The current line of the file
	public int delimflags;      // Flags to determine delimiters
	/// <summary>
	/// CharIsDelimiter and RemoveTextQualifier also treat 2 as the single quote.
	/// </summary>
	public int qualifier;       // Quotation (0=None,1=")
	public string otherdelim;    // Other delimiter char.
    /// <summary>
    /// Character positions where fixed-width columns break, read back with an int cast; n entries
    /// give n + 1 columns.
    /// </summary>
    public ArrayList fixedlines;
	#endregion

		#region Functions
	/// <summary>
	/// delimflags starts at 0, so no character is a delimiter until the caller sets bits.
	/// </summary>
	public EWizTextOpts()
	{
		consecdelim = true;
		skipleading = true;
        headerrow = false;
        delimtype = (int)DelimitType.DELIMIT;
		numlines = 0;
		firstrow = 0;
		currline = 0;
		delimflags = 0;
        qualifier = 1;
        otherdelim = "";
		nodata = false;
		nodatavalue = -999;
        fixedlines = new ArrayList();
	}

	/// <summary>
	/// Puts the next column in returnstr and shortens curstring past it. Returns false when
	/// curstring is empty or when currcol has no fixed-width range. Delimited mode ignores
	/// origstring. Fixed mode copies by position from origstring and only trims curstring by the
	/// column width.
	/// </summary>
	public bool ReadColumn(string origstring, ref string curstring, ref string returnstr,
		int currcol )
	{
		bool collected;
		int lead = 0;
		int szOrig;

		bool insideText = false;
		szOrig = curstring.Length;
		if (szOrig == 0)
		{
			// Nothing here to process.
			return false;
		}
        if (delimtype == (int)DelimitType.DELIMIT)
        {
            // This is a delimiting type, just find the next char
            if (skipleading && (currcol == 0))
            {
                // Collect leading spaces and quotes
                for (lead = 0; ((lead < szOrig) && (CharIsDelimiter(curstring[lead], ref insideText, false))); lead++) { }
                // Was this line just spaces?
                if (lead > 0)
                {
                    curstring = StringHelper.Right(curstring, curstring.Length - lead);
                }
            }
            if (curstring.Length == 0)
            {
                // The entire line, which consisted of just spaces
                //  is completed.
                return false;
            }

            szOrig = curstring.Length;
            // If no delimiter is found, both positions stay past the end, so the whole remainder
            // is requested and curstring becomes empty.
            int fncresetpos = szOrig + 1;
            int moveindex = fncresetpos;
            lead = 0;
            collected = false;
            while ((!collected) && (lead < szOrig))
            {
                // Move past any consecutive delimiters
                if (CharIsDelimiter(curstring[lead], ref insideText, true))
                {
                    collected = true;
                    fncresetpos = lead;
                    moveindex = lead;
                    if (consecdelim)
                    {
                        // Example, comma enabled, "a,,b": the first comma is at 1 and this loop
                        // moves lead to 2, so the calls give "a" then "b". With consecdelim off
                        // they give "a", an empty column, then "b".
                        for (; (((lead + 1) < szOrig) && (CharIsDelimiter(curstring[lead + 1], ref insideText, false))); lead++) { }
                        moveindex = lead;
                    }
                }
                else
                    lead++;

            }

            returnstr = StringHelper.Left(curstring, fncresetpos);
            if ((curstring.Length - (moveindex + 1)) < 0)
            {
                curstring = "";
            }
            else
            {
                curstring = StringHelper.Right(curstring, curstring.Length - (moveindex + 1));
            }
        }
        else
        {
            // Parse fixed size text
            returnstr = "";
            int startpos = 0;
            int endpos = origstring.Length;
            // Example, fixedlines {5, 10}, line "abcdefghijklmno": column 0 is "abcde", column 1
            // is "fghij", column 2 runs to the line end as "klmno", and column 3 returns false.
            // With no break positions the line is one column.
            if (fixedlines.Count > 0)
            {
                if (currcol == 0)
                {
                    endpos = (int)fixedlines[currcol];
                }
                else if (currcol == fixedlines.Count)
                {
                    startpos = (int)fixedlines[currcol - 1];
                }
                else if ((currcol > 0) && (currcol < fixedlines.Count))
                {
                    startpos = (int)fixedlines[currcol - 1];
                    endpos = (int)fixedlines[currcol];
                }
                else
                {
                    return false;
                }
            }
            int nCopied = 0;
            for (int j = startpos; j < endpos; j++, nCopied++)
            {
                if (j < origstring.Length)
                {
                    returnstr += origstring[j];
                }
            }
            StringHelper.Left(returnstr, nCopied);
            // Move past what was used
            curstring = StringHelper.Right(curstring, curstring.Length - (endpos - startpos));
        }

		return true;
    }

	/// <summary>
	/// With a_checktext true and a qualifier set, each matching quote toggles a_insideText and
	/// returns false, so it stays in the column text, and no delimiter is reported inside quotes.
	/// With a_checktext false the quote state is ignored.
	/// </summary>
	private bool CharIsDelimiter(char currchar, ref bool a_insideText, bool a_checktext)
	{
		if( qualifier != 0 ) 
		{
			if( a_checktext ) 
			{
				if( !a_insideText ) 
				{
					if( qualifier == 1 && currchar == '"' ) 
					{
						a_insideText = true;
						return false;
					} 
					else if( qualifier == 2 && currchar == '\'' ) 
					{
						a_insideText = true;
						return false;
					} 
				}
				if( a_insideText )
				{
					if( qualifier == 1 && currchar == '"' )
					{
						a_insideText = false;
						return false;
					}
					else if( qualifier == 2 && currchar == '\'' )
					{
						a_insideText = false;
						return false;
					} 
				}
			}
		}
		if( !a_insideText || !a_checktext ) 
		{
			if( ((delimflags & DELIMSPACE) != 0) && currchar == ' ' ) 
			{
				return true;
			}
			if( ((delimflags & DELIMTAB) != 0) && currchar == '\t' ) 
			{
				return true;
			} 
			if( ((delimflags & DELIMSEMI) != 0) && currchar == ';' ) 
			{
				return true;
			}
			if( ((delimflags & DELIMCOMMA) != 0) && currchar == ',' ) 
			{
				return true;
			}
			if( ((delimflags & DELIMOTHER) != 0) && (otherdelim.Length > 0) && currchar == otherdelim[0]) 
			{
				return true;
			}
		}
		return false;
	}

	/// <summary>
	/// In delimited mode, returns the most columns that any of up to five sample lines yields,
	/// starting at the first data row, and restores the stream position. A null stream gives 0;
	/// fixed mode gives fixedlines.Count + 1.
	/// </summary>
	public int NumberOfImportColumns(ref System.IO.FileStream fp)
	{
		bool success;
		int collumncount = 0;
		long curpos;
		string sLine="";
        string[] sLines =new string[5];
        
        if (fp == null)
        {
            return 0;
        }
        if( delimtype == (int) DelimitType.DELIMIT) 
		{
			curpos = fp.Position;

			fp.Position = 0;
			// firstrow is 1-based: nGoto - 1 lines are skipped, so firstrow 1 skips none and a
			// header row adds one.
			int nGoto = firstrow;
			if (headerrow)
			{
				nGoto ++;
			}
            System.IO.StreamReader sRead = new System.IO.StreamReader(fp);
            for (int l = 0; l < (nGoto - 1); l++)
            {
                if (sRead.Peek() >= 0) sLine = sRead.ReadLine();
                else sLine = "";
            }
            for (int l = 0; l < 5; l++)
            {

                if (sRead.Peek() >= 0) sLines[l] = sRead.ReadLine();
                else sLines[l] = "";
            }

            success = true;
            // Each pass takes one column from every line; a pass where no line yields one ends the
            // loop.
            while (success)
            {
                success = false;
                for (int l = 0; l < 5; l++)
                {
                    {
                        string temp = sLines[l];
                        if (ReadColumn("", ref temp, ref sLine, collumncount))
                        {
                            success = true;
                        }
                        sLines[l] = temp;
                    }
                }
                if (success)
                {
                    collumncount++;
                }
            }
			// restore initial file position 
			fp.Position = curpos;
			return collumncount;
		} 
		else 
		{
			return fixedlines.Count + 1;
		}
	}

	/// <summary>
	/// Strips leading and trailing double quotes for 1 or single quotes for 2; the parameter, not
	/// the field, chooses which.
	/// </summary>
	public void RemoveTextQualifier(ref string curtext, int qualifier)
	{
		string locts = curtext;
        string some = "\"";
        string chars = "'";
		if( qualifier == 1)
			curtext = locts.Trim(some.ToCharArray());
		if( qualifier == 2)
			curtext = locts.Trim(chars.ToCharArray());
	}

	/// <summary>
	/// numlines 100 and firstrow 3 give 98, rows 3 through 100.
	/// </summary>
	public int NumberOfImportLines(out int firstrow)
	{
		firstrow = this.firstrow;
		return numlines - (this.firstrow-1); 
	}
	/// <summary>
	/// Adds to a_numlines, so the caller must start it at 0. Counting begins at the stream's
	/// current position, and the stream is rewound to the start afterwards.
	/// </summary>
	public void NumLinesInFile(ref System.IO.FileStream fp,string fname, ref int a_numlines)
	{
        System.IO.StreamReader sRead = new System.IO.StreamReader(fp);

        while (sRead.Peek() >= 0)
        {
            sRead.ReadLine();
            a_numlines = a_numlines +1;

        }

        fp.Position = 0;

    }
	#endregion // functions
}
}
