using System;
using System.Security.Cryptography;

namespace ezid
{
    public class ezid
    {


        private static string mAlphaNum = "abcdefghijklmnopqrstuvwxyz" + "1234567890";

        private static string mUcase = "ABCDEFGHIJKLMNOPQRSTUVWXYZ";
        
        private static string mSymbols = "~!@#$%^&*()_+{}[]|,.<>?";
        
        public static  string NewId(int mIdLen, bool mUseUcase = false, bool mUseSymbols = false)
        {
           
            // Lengths below 4 become 4 and lengths above 100 become 100, so zero or negative input
            // still yields a four-character id.
            if ((mIdLen < 4))
            {
                mIdLen = 4;
            }
            else if ((mIdLen > 100))
            {
                mIdLen = 100;
            }
            string tCharList = (mAlphaNum);
            if (mUseUcase)
            {
                // Uppercase and symbols are appended after the lowercase letters, keeping those
                // letters at indices 0 to 25.
                tCharList = (tCharList + mUcase);
            }
            if (mUseSymbols)
            {
                tCharList = (tCharList + mSymbols);
            }
            string tResult = "";
            // Inclusive bound: a length of 8 runs i from 0 to 7.
            int tLength = (mIdLen - 1);
            for (int i = 0; (i <= tLength); i = (i + 1))
            {
                if ((i > 0))
                {
                    tResult = (tResult + tCharList.Substring(RandomNumberGenerator.GetInt32(tCharList.Length), 1));
                }
                else
                {
                    // Index 0 always picks from the first 26 characters of the list, which are the
                    // lowercase letters, so the first character is never a digit, uppercase letter
                    // or symbol.
                    tResult = (tResult + tCharList.Substring(RandomNumberGenerator.GetInt32(26), 1));
                }
            }
            return tResult;
        }
   
    }
}
