using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace Simple.FileFunctions
{
    /// <summary>The product whose branding (icon) the program's forms show.</summary>
    public static class AppBranding
    {
        public static string ProductKey { get; set; }

        /// <summary>
        /// The icon file of the product in the program's folder (&lt;ProductKey&gt;.ico), or null
        /// when there is none.
        /// </summary>
        public static string IconFile
        {
            get
            {
                if (String.IsNullOrEmpty(ProductKey)) return null;
                string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ProductKey + ".ico");
                return File.Exists(path) ? path : null;
            }
        }
    }

    public static class FormBranding
    {
        private static bool s_applied;
        private static readonly HashSet<Form> s_done = new HashSet<Form>();

        /// <summary>
        /// From now on every form the program opens gets the product's icon, when
        /// AppBranding.IconFile exists. Forms are picked up when the application is idle.
        /// </summary>
        public static void ApplyToAllForms()
        {
            if (s_applied) return;
            s_applied = true;
            Application.Idle += OnIdle;
        }

        private static void OnIdle(object sender, EventArgs e)
        {
            string iconFile = AppBranding.IconFile;
            if (iconFile == null) return;
            foreach (Form form in Application.OpenForms)
            {
                if (s_done.Add(form))
                {
                    try { form.Icon = new Icon(iconFile); }
                    catch (Exception) { }
                    form.FormClosed += (s, a) => s_done.Remove((Form)s);
                }
            }
        }
    }
}
