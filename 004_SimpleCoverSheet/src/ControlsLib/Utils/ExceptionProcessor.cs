using System;

namespace SimpleCoversheet.Controls.Utils
{
    /// <summary>The controls library's name for the program's error handler.</summary>
    public static class ExceptionProcessor
    {
        public static void Process(Exception exception)
        {
            SimpleCoverSheet.Utils.ExceptionProcessor.Process(exception);
        }
    }
}
