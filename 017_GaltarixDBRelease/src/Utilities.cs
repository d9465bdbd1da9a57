/*
 * Supplies small helper types for a release-setup user interface: a combo box item that shows a
 * description while carrying an image format, an exception for a missing index grid column, a grid
 * that holds setup data and can run its own validation, a text box that turns Return into a
 * KeyDown event, and a Link record. Link pairs a destination with a source, a source type and an
 * index field type. The types share no state and are used independently by other code. Link's
 * type-based constructor maps a .NET System.Type to an index field type by the type's short name.
 */
using System;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Data.SqlClient;
using Microsoft.VisualBasic;
using System.ComponentModel;
namespace Galtarix.DBRelease
{
    // This shows a way to cache the ComboBox item used to show image type, while storing the real image type
    //   in an object for easier use elsewhere.
    internal class ImageTypeComboBoxItem
    {
        private string m_description;
        private Galtarix.CapLib4.Interop.CAP_IMAGE_FORMAT m_type;
        /// <summary>
        /// Copies Description and Type from imageType once, so later changes to that ImageType are
        /// not seen by this item.
        /// </summary>
        public ImageTypeComboBoxItem(ImageType imageType)
        {
            m_description = imageType.Description;
            m_type = imageType.Type;
        }
        public ImageTypeComboBoxItem(string description, Galtarix.CapLib4.Interop.CAP_IMAGE_FORMAT type)
        {
            m_description = description;
            m_type = type;
        }
        /// <summary>
        /// Returning the description makes a ComboBox display this text, while the selected item
        /// still gives back the format through Type.
        /// </summary>
        public override string ToString()
        {
            return m_description;
        }
        public string Description
        {
            get
            {
                return m_description;
            }
        }
        public Galtarix.CapLib4.Interop.CAP_IMAGE_FORMAT Type
        {
            get
            {
                return m_type;
            }
        }
    }

    // Exception to be thrown when required column for index value grid is missing
    public class IndexColumnMissingException : System.Exception
    {
        public IndexColumnMissingException()
            : base()
        {
        }
        public IndexColumnMissingException(string message)
            : base(message)
        {
        }
        /// <summary>
        /// Keeps the causing exception as InnerException so the original failure is not lost when
        /// this one is thrown.
        /// </summary>
        public IndexColumnMissingException(string message, System.Exception innerException)
            : base(message, innerException)
        {
        }
    }


    // Declare a class for Index Value grid with all options turned on to allow users to edit values
    public class IndexValueDataGridView : System.Windows.Forms.DataGridView
    {
        private Galtarix.ReleaseLib.ReleaseSetupData m_setupData;
        /// <summary>
        /// Only stored here; this grid never reads it itself, so other code holding the grid is
        /// what uses it.
        /// </summary>
        public Galtarix.ReleaseLib.ReleaseSetupData SetupData
        {
            get
            {
                return m_setupData;
            }
            set
            {
                m_setupData = value;
            }
        }
        public IndexValueDataGridView() : base()
        {
        }
        /// <summary>
        /// Raises the Validating event directly with a new, uncancelled CancelEventArgs so
        /// validation handlers run without a focus change; any Cancel a handler sets is not
        /// returned to the caller.
        /// </summary>
        public void PerformValidation()
        {
            OnValidating(new CancelEventArgs());
        }
    }

    // Declare a class for Index value cell, throw KeyDown event for controller to jump out of edit mode
    public class IndexValueTextBox : System.Windows.Forms.TextBox
    {
        protected override bool ProcessCmdKey(ref System.Windows.Forms.Message msg, System.Windows.Forms.Keys keyData)
        {
            // Only a message whose Msg is 256 combined with the Return key is intercepted; the
            // non-short-circuit & evaluates both sides, which has no side effects here.
            if (msg.Msg == 256 & keyData == Keys.Return)
            {
                // Subscribers to KeyDown receive Return here, and returning true marks the key as
                // handled so the base class does not process it too.
                OnKeyDown(new KeyEventArgs(keyData));
                return true;
            }
            else
            {
                // Every other key or message gets normal command-key handling.
                return base.ProcessCmdKey(ref msg, keyData);
            }
            
        }
    }

    // Classes to hold release setup object types
    internal class Link
    {
        /// <summary>
        /// Destination and source start from constructor arguments, while the data type defaults to
        /// Char unless the type-based constructor or the DataType setter changes it.
        /// </summary>
        private string m_destination;
        private Galtarix.ReleaseLib.DorvolinLinkSourceType m_sourceType;
        private string m_source;
        private Galtarix.ReleaseLib.DorvolinIndexFieldType m_dataType;

        public Link(string destination)
        {
            m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeChar;
            m_destination = destination;
            // The unchecked cast stores -1 as the source type when no source is given, so readers
            // of SourceType must expect that value rather than a named source.
            m_sourceType = unchecked((Galtarix.ReleaseLib.DorvolinLinkSourceType)(-1));
            m_source = string.Empty;
        }
        /// <summary>
        /// dataType must be a System.Type: any other object makes the cast throw
        /// InvalidCastException, and null makes the Name access throw NullReferenceException.
        /// </summary>
        public Link(string destination, object dataType)
        {
            m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeChar;
            m_destination = destination;
            m_sourceType = unchecked((Galtarix.ReleaseLib.DorvolinLinkSourceType)(-1));
            m_source = string.Empty;

            // Matches on the short Name only, so typeof(long) gives "Int64" and becomes Integer,
            // and an unlisted type such as Guid falls through and keeps the Char default set
            // above.
            switch (((System.Type)dataType).Name)
            {
                // Boolean, Byte and SByte all map to SmallInt.
                case "Boolean":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeSmallInt;
                        break;
                    }
                case "Byte":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeSmallInt;
                        break;
                    }
                case "Char":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeChar;
                        break;
                    }
                case "DateTime":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeDate;
                        break;
                    }
                case "Decimal":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeNumeric;
                        break;
                    }
                case "Double":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeDouble;
                        break;
                    }
                // Every integer width, signed or unsigned from Int16 to UInt64, maps to the same
                // Integer field type.
                case "Int16":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeInteger;
                        break;
                    }
                case "Int32":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeInteger;
                        break;
                    }
                case "Int64":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeInteger;
                        break;
                    }
                case "SByte":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeSmallInt;
                        break;
                    }
                case "Single":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeFloat;
                        break;
                    }
                // A String becomes VarChar, while a single Char stays the fixed Char type.
                case "String":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeVarChar;
                        break;
                    }
                case "TimeSpan":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeTime;
                        break;
                    }
                case "UInt16":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeInteger;
                        break;
                    }
                case "UInt32":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeInteger;
                        break;
                    }
                case "UInt64":
                    {
                        m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeInteger;
                        break;
                    }
            }
        }
        /// <summary>
        /// This constructor sets the source explicitly but leaves DataType at Char; callers who
        /// need another type set it through the DataType property.
        /// </summary>
        public Link(string destination, Galtarix.ReleaseLib.DorvolinLinkSourceType sourceType, string source)
        {
            m_dataType = Galtarix.ReleaseLib.DorvolinIndexFieldType.DorvolinIndexFieldTypeChar;
            m_destination = destination;
            m_sourceType = sourceType;
            m_source = source;
        }
        public string Destination
        {
            get
            {
                return m_destination;
            }
            set
            {
                m_destination = value;
            }
        }
        public Galtarix.ReleaseLib.DorvolinLinkSourceType SourceType
        {
            get
            {
                return m_sourceType;
            }
            set
            {
                m_sourceType = value;
            }
        }
        public string Source
        {
            get
            {
                return m_source;
            }
            set
            {
                m_source = value;
            }
        }
        /// <summary>
        /// The setter overrides whatever type the constructor chose.
        /// </summary>
        public Galtarix.ReleaseLib.DorvolinIndexFieldType DataType
        {
            get
            {
                return m_dataType;
            }
            set
            {
                m_dataType = value;
            }
        }
    }

}
