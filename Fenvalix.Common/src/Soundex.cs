/*
 * Computes four-character Soundex codes for names: the first letter, then up to three digits that
 * group similar consonant sounds, padded with zeros. The public overload uppercases the name. For
 * names beginning with VAN or CON it also fills altsoundex with the code of the name without those
 * three letters, so VANDYKE gets an alternate code from DYKE. TransFormChar maps each letter to a
 * group digit, or to a negative marker for vowels, for H and W, and for Y.
 */
using System;
using System.Linq;
using System.Text;

namespace Fenvalix.Common
{
    public static class Soundex
    {
        public static string GetSoundex(string name, ref string altsoundex)
        {
            // 1) Some names don't really work right.  We will put in some "special processing" to handle these.
            name = name.ToUpper();
            string retfname;
            // A null name throws at the ToUpper call above. For names outside the VAN and CON
            // case, altsoundex is left untouched.
            if (name.StartsWith("VAN") || name.StartsWith("CON"))
            {
                if(name.Length >= 4)
                {
                    // The prefix is stripped before coding, so the alternate code starts from the
                    // fourth letter.
                    altsoundex = GetSoundex(name.Substring(3));
                    retfname = GetSoundex(name);
                }
                else
                {
                    retfname = GetSoundex(name);
                }
            }
            else if (name.StartsWith("DE") || name.StartsWith("DI") || name.StartsWith("LA") || name.StartsWith("LE"))
            {
                if (name.Length >= 3)
                {
                    retfname = GetSoundex(name);
                }
                else
                {
                    retfname = GetSoundex(name);
                }
            }
            else
            {
                retfname = GetSoundex(name);
            }

            // Now, we can return the ID
            return retfname;
        }

        private static string GetSoundex(string name)
        {
            // crid holds the last digit written (or the first letter's code), so adjacent letters
            // in the same group produce a single digit.
            int crid = 0;
            bool matchpossible = false;
            StringBuilder stb = new StringBuilder();
            int len = name.Length;
            string retfname;
            int curid;
            if (len > 0)
            {
                // Add the 1st character always
                stb.Append(name.Substring(0, 1));
                // Get it's code
                crid = TransFormChar(name.Substring(0, 1));
                for (int i = 1; i <= len - 1; i++)
                {
                    curid = TransFormChar(name.Substring(i, 1));
                    switch (curid)
                    {
                        // A vowel or Y between two letters of one group lets the second letter be
                        // coded again, while H and W do not separate them. Characters coded 0
                        // (anything not listed) are skipped without changing either flag.
                        case -3:
                            matchpossible = true;
                            break;
                        case -2:
                            matchpossible = false;
                            break;
                        case -1:
                            matchpossible = true;
                            break;
                        default:
                            // Tracing ASHCRAFT: A is kept and S adds 2. H clears matchpossible, so
                            // C, which equals crid 2, is dropped. R adds 6, the second A sets
                            // matchpossible, and F adds 1, giving A261 before padding.
                            if (curid >= 1 && curid <= 6)
                            {
                                if (curid != crid)
                                {
                                    stb.Append(curid.ToString());
                                    crid = curid;
                                }
                                else
                                {
                                    if (matchpossible)
                                    {
                                        stb.Append(curid.ToString());
                                        crid = curid;
                                    }
                                }
                                matchpossible = false;
                            }
                            break;
                    }
                }
                stb.Append("0000");
                // Padding and then cutting to four characters keeps only the first three digits
                // and turns a one-letter name such as A into A000. An empty name gives an empty
                // string.
                retfname = stb.ToString().Substring(0, 4);
            }
            else
            {
                retfname = "";
            }
            return retfname;
        }

        /// <summary>Part of Soundex process</summary>
        private static int TransFormChar(string aString)
        {
            // Only uppercase letters are matched, which holds because the public overload
            // uppercases the name before any character reaches here.
            switch (aString)
            {
                case "A":
                case "E":
                case "I":
                case "O":
                case "U":
                    return -3;
                case "H":
                case "W":
                    return -2;
                case "Y":
                    return -1;
                case "B":
                case "F":
                case "P":
                case "V":
                    return 1;
                case "C":
                case "G":
                case "J":
                case "K":
                case "Q":
                case "S":
                case "X":
                case "Z":
                    return 2;
                case "D":
                case "T":
                    return 3;
                case "L":
                    return 4;
                case "M":
                case "N":
                    return 5;
                case "R":
                    return 6;
                default:
                    return 0;
            }
        }
    }
}
