using System;
using System.Drawing;

namespace SimpleCoverSheet.Designer
{
    // Arguments for when a new rectangle is created (but not added) in the designer
	public class CRectangleCreatedEventArgs : EventArgs
	{
        /// <summary>
        /// Rectangle is a value type, so handlers get their own copy and cannot change the sender's
        /// rectangle.
        /// </summary>
        public readonly Rectangle CreatedRectangle;

        public CRectangleCreatedEventArgs(Rectangle createdRectangle)
        {
			this.CreatedRectangle = createdRectangle;
		}
	}
}
