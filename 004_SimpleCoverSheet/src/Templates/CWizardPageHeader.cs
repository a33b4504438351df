/*
 * Holds the header text and instructions for one numbered wizard page, kept in a template and read
 * and written as XML through SerializeHelper. Two text boxes from GetListOfControlsToConfigure
 * edit it, and each text change is written straight back to the header. Its caption is the
 * localized word for page followed by the number.
 */
using System;
using BarcodeConfigurator;
using SimpleCoversheet.Controls;

namespace SimpleCoverSheet.Templates
{
    [Serializable]
    public sealed class CWizardPageHeader : System.Xml.Serialization.IXmlSerializable, IConfigurableObject
    {
        #region Properties

        public string HeaderText
        {
            get
            {
                return m_sHeaderText;
            }
            set
            {
                m_sHeaderText = value;
            }
        }

        public string Instructions
        {
            get
            {
                return m_sInstructions;
            }
            set
            {
                m_sInstructions = value;
            }
        }

        /// <summary>
        /// CWizardPageHeaderCollection keys headers by this number, and changing it after adding
        /// does not re-key the header there.
        /// </summary>
        public int PageNumber
        {
            get
            {
                return m_iPageNumber;
            }
            set
            {
                // Negative values throw before the field changes.
                if (value < 0)
                {
                    throw new ArgumentOutOfRangeException("PageNumber", value, "Page number should be positive non zero value.");
                }
                m_iPageNumber = value;
            }
        }

        #endregion

        #region Members

        private string m_sHeaderText;

        private string m_sInstructions;

        private int m_iPageNumber;

        #endregion

        #region Constructor
        
        public CWizardPageHeader()
        {
        }

        public CWizardPageHeader(string headerText, string instructionsText, int pageNumber)
        {
            HeaderText = headerText;
            Instructions = instructionsText;
            // Goes through the setter, so a negative page number makes construction throw.
            PageNumber = pageNumber;
        }

        #endregion

        #region IXmlSerializable Members

        public System.Xml.Schema.XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(System.Xml.XmlReader reader)
        {
            // Reads the properties and then consumes the closing tag, so the reader stops after
            // this header for the enclosing collection.
            SimpleCoversheet.Controls.Utils.SerializeHelper.DeserializeProperties(reader, this);

            //read end element
            reader.ReadEndElement();
        }

        public void WriteXml(System.Xml.XmlWriter writer)
        {
            SimpleCoversheet.Controls.Utils.SerializeHelper.SerializeProperties(writer, this);
        }

        #endregion

        /// <summary>
        /// The first box edits HeaderText and the second Instructions; the handlers below copy each
        /// change at once.
        /// </summary>
        System.Windows.Forms.Control[] IConfigurableObject.GetListOfControlsToConfigure()
        {
            System.Windows.Forms.Control[] ctControlsList =
                 new System.Windows.Forms.Control[]
                 {
                     new BarcodeConfigurator.CBaseTextboxControl(SimpleCoverSheet.Localization.Localizer.HeaderText, HeaderText, new System.Drawing.Size(88, 30)),
                     new BarcodeConfigurator.CBaseTextboxControl(SimpleCoverSheet.Localization.Localizer.InstructionText, Instructions, new System.Drawing.Size(88, 30))
                 };
            ctControlsList[0].TextChanged += HeaderText_TextChanged;
            ctControlsList[1].TextChanged += InstructionText_TextChanged;
            return ctControlsList;
        }

        private void InstructionText_TextChanged(object sender, EventArgs e)
        {
            System.Windows.Forms.Control ctInstructionText = sender as System.Windows.Forms.Control;
            if (ctInstructionText != null)
            {
                Instructions = ctInstructionText.Text;
            }
        }

        private void HeaderText_TextChanged(object sender, EventArgs e)
        {
            System.Windows.Forms.Control ctHeaderText = sender as System.Windows.Forms.Control;
            if (ctHeaderText != null)
            {
                HeaderText = ctHeaderText.Text;
            }
        }

        #region IConfigurableObject Members

        string IConfigurableObject.Caption
        {
            // Page 2, for example, gives the localized page word followed by " 2".
            get { return SimpleCoverSheet.Localization.Localizer.Page + " " + PageNumber.ToString(); }
        }

        #endregion
    }
}
