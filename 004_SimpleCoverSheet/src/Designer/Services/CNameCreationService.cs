/*
 * Gives designer components default names and checks names typed by the user. CreateName takes a
 * prefix from the class attribute or the type name, then appends the lowest number from 1 up that
 * no component in the container has. IsNameValid, IsValidName and ValidateName share a single
 * check, and each reports its result in a different way: a reason string, a bool, or an exception.
 */
using System;
using System.ComponentModel.Design.Serialization;
using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Utils;
using System.ComponentModel.Design;
using System.ComponentModel;

using SimpleCoversheet;

namespace SimpleCoverSheet.Designer.Services
{
    public class CNameCreationService : INameCreationService
    {
        // Members

        private IDesignerHost m_DesignerHost = null;

        public CNameCreationService(IDesignerHost host)
        {
            if(host == null)
            {
                throw new ArgumentNullException(Localizer.CNameCreationService_CouldNotCreateNameCreationService); 
            }

            m_DesignerHost = host;
        }

        #region INameCreationService Members

        public string CreateName(IContainer container, Type dataType)
        {
            if(container == null || dataType == null)
            {
                throw new ArgumentNullException(Localizer.CNameCreationService_WrongParametersToCreateNewControlName);
            }

            string strTypeName = null;

            // First, check to see if the class name is overriden with the class attribute.
            CCustomClassNameAttribute[] attributes = null;
            try
            {
                // If the attribute cannot be read, the exception is swallowed and attributes stays
                // null, so the name falls back to the type name.
                attributes = (CCustomClassNameAttribute[])dataType.GetCustomAttributes(typeof(CCustomClassNameAttribute), false);
            }
            catch
            {
                ;
            }
            
            if (attributes != null && attributes.Length == 1)
            {
                strTypeName = attributes[0].ClassName;
            }
            else
            {
                // The type name's first letter is lowercased, for example TextBox becomes textBox.
                strTypeName = Char.ToLower(dataType.Name[0]) + dataType.Name.Substring(1);
            }

            long lMax = 1;
            // The loop runs at most once per component, so with N components it tries the suffixes
            // 1 to N+1. If textBox1 and textBox2 exist, it stops and returns textBox3.
            foreach (IComponent compComponent in container.Components)
            {
                if (container.Components[strTypeName + lMax.ToString()] == null)
                {
                    break;
                }
                else
                {
                    lMax++;
                }
            }

            return strTypeName + lMax.ToString();
        }

        public bool IsNameValid(string name, out string reason)
        {
            reason = Localizer.CNameCreationService_NameIsValid;

            try
            {
                if (name == null || name.Length == 0)                    
                {
                    reason = Localizer.CNameCreationService_NameCouldNotBeEmpty;
                    return false;
                }

                foreach (char symbol in name)
                {
                    // Char.IsLetterOrDigit accepts any Unicode letter or digit. No rule is applied
                    // to the first character, so a name such as "1abc" passes this check.
                    if (!Char.IsLetterOrDigit(symbol) && symbol != '_')
                    {
                        reason = String.Format(Localizer.CNameCreationService_NameAlphanumericOnly, name);
                        return false;
                    }
                }

                // The host's container is cast to CDesignComponentContainer; if the cast fails,
                // the exception is reported below and the name counts as invalid.
                if (((CDesignComponentContainer)m_DesignerHost.Container).ContainsName(name))
                {
                    reason = String.Format(Localizer.CNameCreationService_NameAlreadyInUse, name);
                    return false;                    
                }
            }
            catch (Exception ex)
            {
                ExceptionProcessor.Process(new ApplicationException(Localizer.CNameCreationService_ErrorValidatingNewControlName, ex));
                return false;
            }            

            return true;
        }

        public bool IsValidName(string name)
        {
            string reason = null;

            return IsNameValid(name, out reason);
        }

        public void ValidateName(string name)
        {
            if (!IsValidName(name))
            {
                // Throws a plain Exception, whose message holds only the name and not the reason
                // that IsNameValid worked out.
                throw new Exception(String.Format(Localizer.CNameCreationService_InvalidName, name));
            }
        }

        #endregion
    }
}
