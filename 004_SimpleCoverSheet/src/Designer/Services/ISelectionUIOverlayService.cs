/*
 * Contract for the overlay above the sheet: it reports selection starts, context-menu requests,
 * key presses and focus changes through events, and lets callers show it, raise it, and set its
 * cursor.
 */
using System;
using System.Windows.Forms;

namespace SimpleCoverSheet.Designer.Services
{
    /// <summary>The transparent layer over the sheet that shows and tracks the selection.</summary>
    public interface ISelectionUIOverlayService
    {
        event EventHandler<CSelectionStartedEvenArgs> SelectionStarted;
        event EventHandler<CContextMenuRequestedEventArgs> ContextMenuRequested;
        event KeyEventHandler KeyDownPressed;
        event EventHandler GotFocus;
        event EventHandler LostFocus;
        bool Focused { get; }
        Control[] Listeners { get; set; }
        void Show();
        void BringToFront();
        void SetCursor(Cursor cursorToSet);
    }
}
