using System;

namespace Simple.FileFunctions
{
    public static class Strings
    {
        /// <summary>
        /// A one-element array holding Value.
        /// </summary>
        public static string[] StringArray(string Value)
        {
            return new string[] { Value };
        }

        /// <summary>
        /// Appends Value to the array, making it when null.
        /// </summary>
        public static void StringAdd(ref string[] Values, string Value)
        {
            if (Values == null) { Values = new string[0]; }
            Array.Resize(ref Values, Values.Length + 1);
            Values[Values.Length - 1] = Value;
        }
    }
}
