using System;
using System.IO;

namespace Simple.FileEditor
{
    /// <summary>
    /// Used to store a file path and a related frame index. Just to make code look cleaner.
    /// </summary>
    public struct FileFramePair
    {
        /// <summary>
        /// Holds a file path with a frame index within that file.
        /// </summary>
        private string _fileName;
        private int _frame;

        public FileFramePair(String fileName, int frame)
        {
            _fileName=fileName;
            _frame=frame;
        }

        public string FileName
        {
            get { return _fileName; }
            set { _fileName = value; }
        }
        public int Frame
        {
            get { return _frame; }
            set { _frame = value; }
        }
        /// <summary>
        /// Shows only the file name, so pairs from same-named files in different folders print
        /// alike.
        /// </summary>
        public override string ToString()
        {
            return Path.GetFileName(_fileName);
        }
    }
}
