using System;
using System.Reflection;
using System.Xml;

namespace PWDiagnosisScanComponent
{
    /// <summary>
    /// gathers XML attribute functions
    /// </summary>
    public class XmlUtil
    {

        /// <summary>
        /// Get an attribute value from the given node.
        /// </summary>
        /// <param name="node">the node to extract the attribute from</param>
        /// <param name="attrname">the name of the attribute desired</param>
        /// <returns>the attribute value or null</returns>
        public static string GetAttributeValue(XmlNode node, string attrname)
        {
            string value = null;
            try
            {
                if (node != null)
                {
                    // Attributes is null for non-element nodes, which throws here.
                    XmlNode attnode = node.Attributes.GetNamedItem(attrname);
                    if (attnode != null)
                    {
                        value = attnode.Value;
                    }
                }
            }
            catch (Exception e)
            {
                // The message is built but never used; the exception is rethrown unchanged.
                string message = string.Format("Error occured in method of '{0}'", Assembly.GetExecutingAssembly().GetType().FullName);
                throw;
            }
            return value;
        }

        /// <summary>
        /// Get an attribute value as an Int32 from the given node.
        /// </summary>
        /// <param name="node">the node to extract the attribute from</param>
        /// <param name="attrname">the name of the attribute desired</param>
        /// <returns>the attribute value or Int32.MinValue</returns>
        public static int GetAttributeValueAsInt32(XmlNode node, string attrname)
        {
            int value = Int32.MinValue;
            try
            {
                // A missing attribute or node gives Int32.MinValue; non-numeric or out-of-range
                // text throws FormatException or OverflowException.
                string text = GetAttributeValue(node, attrname);
                if (text != null) value = System.Convert.ToInt32(text);
            }
            catch (Exception e)
            {
                string message = string.Format("Error occured in GetAttributeValueAsInt32 of '{0}'", Assembly.GetExecutingAssembly().GetType().FullName);
                throw;
            }
            return value;
        }
    }
}
