/*
 * Describes one IRD print job: the source file, the cash letter, bundle and item ranges, creator
 * details, DPI, void and separator options and the paper layout. Choosing a PaperType derives the
 * page size, the items per page (nUp) and the qualified-return flag from one switch, so those
 * three normally follow from it. Validate checks that the work directory is set and exists, and
 * throws x9Exception otherwise.
 */
using System;
using System.IO;

namespace MelsaRia.IRDPrint.Formatters
{
    public class x9IRD : x9BASE
    {
        public string File { get; private set; }

        public x9IRD(string file)
        {
            // The sizes must exist before PaperType is assigned, because its setter writes
            // PaperSizeX.Inches and PaperSizeY.Inches.
            PaperSizeY = new x9Size(1100);
            PaperSizeX = new x9Size(850);
            CreationDate = DateTime.Now;
            CreatorRoutingNumber = "";
            DPI = 200;
            GenerateSeparatorPages = false;
            GenerateSemaphoreFiles = false;
            PaperType = PaperType.NonQualified_3up_11inch;
            ReverseFrontAndBack = false;
            Void = false;
            // Goes through the base setter, so it also points the shared x9Folder work and log
            // folders at the system temp folder.
            WorkDirectory = Path.GetTempPath();
            // Each range defaults to 0 through Int32.MaxValue.
            CashLetterRange = new Range(0, Int32.MaxValue);
            BundleRange = new Range(0, Int32.MaxValue);
            ItemRange = new Range(0, Int32.MaxValue);
            IsRNL = false;
            PrinterName = OutputDevices.x9Direct_Printer.DefaultPrinter;

            // Stored as an absolute path, with a relative name resolved against the current
            // directory.
            File = Path.GetFullPath(file);
            AutoCleanUp = true;
        }

        public Range CashLetterRange { get; set; }
        public Range BundleRange { get; set; }
        public Range ItemRange { get; set; }
        public DateTime CreationDate { get; set; }
        public string CreatorRoutingNumber { get; set; }
        public int DPI { get; set; }
        public bool GenerateSemaphoreFiles { get; set; }
        public bool GenerateSeparatorPages { get; set; }
        public bool IsQualifiedReturn { get; set; }
        public x9Size PaperSizeX { get; set; }
        public x9Size PaperSizeY { get; set; }
        public int nUp { get; set; }
        private PaperType _PaperType = PaperType.NonQualified_3up_11inch;
        public PaperType PaperType { 
            get
            {
                return _PaperType;
            }
            set
            {
                PaperSizeX.Inches = (float)8.5;
                PaperSizeY.Inches = 11;
                IsQualifiedReturn = false;
                nUp = 3;
                _PaperType = value;
                switch(value)
                {
                    case PaperType.Qualified_1up_11inch:
                        nUp = 1;
                        IsQualifiedReturn = true;
                        break;
                    case PaperType.Qualified_2up_8dot5inch:
                        nUp = 2;
                        IsQualifiedReturn = true;
                        PaperSizeY.Inches = (float)8.5;
                        break;
                    case PaperType.Qualified_3up_13inch:
                        IsQualifiedReturn = true;
                        PaperSizeY.Inches = 13;
                        break;
                    case PaperType.NonQualified_1up_3dot67inch:
                        nUp = 1;
                        PaperSizeY.Inches = (float)3.67;
                        break;
                    case PaperType.NonQualified_1up_11inch_AtBottom:
                        nUp = 1;
                        break;
                    case PaperType.NonQualified_1up_11inch_AtTop:
                        nUp = 1;
                        break;
                    case PaperType.Qualified_TIF:
                        nUp = 1;
                        IsQualifiedReturn = true;
                        PaperSizeY.Inches = x9Size.QualifiedHeight.Inches;
                        break;
                    case PaperType.NonQualified_TIF:
                        nUp = 1;
                        PaperSizeY.Inches = x9Size.NonQualifiedHeight.Inches;
                        break;
                    default:
                        break;
                }
            }
        }
        public bool ReverseFrontAndBack { get; set; }
        public bool Void { get; set; }
        public string PrinterName { get; set; }

        /// <summary>
        /// Only the folder is checked, not File. A null folder and a missing folder give different
        /// result codes.
        /// </summary>
        public void Validate()
        {
            if (WorkDirectory == null)
            {
                throw new x9Exception(new x9Result(x9Result.Code.WORKING_DIR_NOT_SET));
            }

            if (!Directory.Exists(WorkDirectory))
            {
                throw new x9Exception(new x9Result(x9Result.Code.WORKING_DIR_DOES_NOT_EXIST));
            }
        }
    }
}
