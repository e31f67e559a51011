/*
 * Describes one rectangle on a cash letter format's view where endorsement text is placed, with
 * its font, alignment, orientation and a list of text lines. The constructor fills a complete
 * default zone that passes IsValid. IsValid rebuilds ErrorMessage from scratch and joins every
 * failed check into it.
 */
using System;
using System.Collections.Generic;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    public class EndorsementZone
    {
        public int Id { get; set; }

        public int CashLetterFormatId { get; set; }

        public string ViewName { get; set; }

        public string ZoneName { get; set; }

        public decimal X { get; set; }

        public decimal Y { get; set; }

        public decimal Width { get; set; }

        public decimal Height { get; set; }

        public string Font { get; set; }

        public short FontSize { get; set; }

        public string Justification { get; set; }

        public string Orientation { get; set; }

        /// <summary>
        /// Maps the free-text Orientation to the enum case-insensitively: only "vertical" gives
        /// Vertical, and any other text gives Horizontal. Setting it stores the enum name, e.g.
        /// "Vertical", which the getter reads back as Vertical.
        /// </summary>
        public Orientation VerticalOrHorizontal
        {
            get
            {
                return Orientation.ToLower() == "vertical" ? Types.Orientation.Vertical : Types.Orientation.Horizontal;
            }
            set
            {
                Orientation = value.ToString();
            }
        }

        public bool IsBold { get; set; }

        public List<EndorsementZoneLine> EndorsementZoneLines { get; set; }

        public string CashLetterFormatName { get; set; }

        /// <summary>
        /// Display label joining the view, zone and cash letter format names into one string.
        /// </summary>
        public string ViewZoneCashLetterFormatName
        {
            get
            {
                return $"View: {ViewName}, Zone: {ZoneName}, Cash Letter Format: {CashLetterFormatName}";
            }
        }

        public string ErrorMessage { get; set; }

        public EndorsementZone()
        {
            EndorsementZoneLines = new List<EndorsementZoneLine>();
            ViewName = "back";
            ZoneName = "payee_endorsement";
            FontSize = 10;
            Font = "MS Reference Sans Serif";
            X = (decimal) 0.25;
            Y = (decimal) 0.5;
            Width = (decimal) 2.0;
            Height = (decimal) 0.6;
            Justification = "center";
            Orientation = "vertical";
            IsBold = false;
        }

        public bool IsValid()
        {
            var isValid = true;
            ErrorMessage = string.Empty;
            if (String.IsNullOrWhiteSpace(ZoneName))
            {
                ErrorMessage += "The zone name must be specified.";
                isValid = false;
            }
            
            if (String.IsNullOrWhiteSpace(ViewName))
            {
                ErrorMessage += "The view name must be specified.";
                isValid = false;
            }

            if (FontSize <= 0)
            {
                ErrorMessage += "The font size must be specified.";
                isValid = false;
            }

            // All four dimensions must be strictly positive, so a zone placed at X = 0 fails even
            // when its width and height are set.
            if (X <= 0 || Y <= 0 || Width <= 0 || Height <= 0)
            {
                ErrorMessage += "The x, y, width, and height dimensions size must be specified.";
                isValid = false;
            }
            return isValid;
        }
    }
}
