/*
 * Builds random identifier strings with the cryptographic random number generator, drawing from
 * lowercase letters and digits, plus uppercase letters and symbols when asked.
 */
using System;
using System.Security.Cryptography;

namespace ezid
{
    public class ezid
    {


        private static string mAlphaNum = "abcdefghijklmnopqrstuvwxyz" + "1234567890";

        private static string mUcase = "ABCDEFGHIJKLMNOPQRSTUVWXYZ";
        
        private static string mSymbols = "~!@#$%^&*()_+{}[]|,.<>?";
        
        public static string NewId(int pIdLen, bool pUseUcase = false, bool pUseSymbols = false)
        {
           
            // Clamps the length to 4 through 100, so a request for 2 yields 4 characters and 150
            // yields 100.
            if (pIdLen < 4)
            {
                pIdLen = 4;
            }
            else if (pIdLen > 100)
            {
                pIdLen = 100;
            }
            string tCharList = mAlphaNum;
            if (pUseUcase)
            {
                tCharList = tCharList + mUcase;
            }
            if (pUseSymbols)
            {
                tCharList = tCharList + mSymbols;
            }
            string tResult = "";
            for (int i = 0; i < pIdLen; i++)
            {
                if (i > 0)
                {
                    // The exclusive upper bound keeps the index inside the pool.
                    tResult = tResult + tCharList.Substring(RandomNumberGenerator.GetInt32(tCharList.Length), 1);
                }
                else
                {
                    // Drawing from the first 26 characters only means every identifier starts with
                    // a lowercase letter.
                    tResult = tResult + tCharList.Substring(RandomNumberGenerator.GetInt32(26), 1);
                }
            }
            return tResult;
        }
   
    }
}
