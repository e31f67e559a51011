/*
 * Reads a delimited text file with TextFieldParser and turns its rows into Item objects. The
 * constructor checks the file name and that the file exists, then reads the first row into
 * ColumnNames at once, so callers can inspect the headers before choosing a mapping. ReadFile
 * parses the whole file again from the start, rebuilds ColumnNames from the first row, and uses a
 * header-to-property map to fill one Item for each later row.
 */
using ElroRia.Data.Models;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.IO;

namespace ElroRia.Data
{
    /// <summary>
    ///     https://docs.microsoft.com/en-us/dotnet/visual-basic/developing-apps/programming/file-system/how-to-read-and-write-csv-files
    ///     https://stackoverflow.com/questions/3507498/reading-csv-files-using-c-sharp
    /// </summary>
    public class CsvReader
    {
        private string _csvFilename;
        private string[] _delimiter;

        public CsvReader(string filename, string delimiter = ",")
        {
            if (string.IsNullOrWhiteSpace(filename))
            {
                throw new ArgumentNullException(nameof(filename));
            }
            _csvFilename = filename;
            if (!File.Exists(_csvFilename))
            {
                throw new ArgumentException(String.Format("Could not find CSV file {0}", filename));
            }

            // SetDelimiters takes an array of delimiters, so the single delimiter string is
            // wrapped in a one-element array.
            _delimiter = new[] { delimiter };
            ReadColumnHeader();
        }

        public List<string> ColumnNames { get; private set; }

        private void ReadColumnHeader()
        {
            ColumnNames = new List<string>();
            using (var parser = new TextFieldParser(_csvFilename))
            {

                parser.TextFieldType = FieldType.Delimited;
                parser.SetDelimiters(_delimiter);

                // An empty file leaves ColumnNames as an empty list instead of failing.
                if (parser.EndOfData) return;
                var header = parser.ReadFields();
                if (header == null) return;
                foreach (var field in header)
                {
                    ColumnNames.Add(field);
                }

            }
        }
        /// <summary>
        ///     Reads the CSV file and returns a list of Items, based on a mapping of column
        ///     headers in the file and Item properties
        /// </summary>
        /// <param name="columnToFieldMap"></param>
        /// <returns></returns>
        public List<Item> ReadFile(Dictionary<string, string> columnToFieldMap)
        {
            // Maps column position to header name, only for headers that appear as keys in
            // columnToFieldMap; for example, header "Amount,Account" with map {"Account":
            // "AccountNumber"} gives {1: "Account"}.
            var columnFieldMap = new Dictionary<int, string>();
            var itemCollection = new List<Item>();
            // Cleared because the header loop below appends to it again; without this, each call
            // would add the names a second time.
            ColumnNames.Clear();

            using (var parser = new TextFieldParser(_csvFilename))
            {

                parser.TextFieldType = FieldType.Delimited;
                parser.SetDelimiters(_delimiter);

                var iRow = 0;
                while (!parser.EndOfData)
                {
                    var fields = parser.ReadFields();
                    iRow++;
                    if (fields == null) continue;
                    var iColumn = 0;
                    var item = new Item();
                    foreach (var field in fields)
                    {
                        if (iRow == 1)
                        {
                            //capture the header row
                            ColumnNames.Add(field);
                            if (columnToFieldMap.ContainsKey(field))
                            {
                                columnFieldMap.Add(iColumn, field);
                            }
                        }
                        else
                        {
                            // Columns whose header was not mapped, and extra fields beyond the
                            // header width, are skipped; with the map above, the row "10,123" sets
                            // AccountNumber to "123" and ignores "10".
                            if (columnFieldMap.ContainsKey(iColumn))
                            {
                                var propName = columnToFieldMap[columnFieldMap[iColumn]];
                                item.SetPropertyValue(propName, field);
                            }
                        }
                        iColumn++;
                    }

                    // The header row is never returned as an Item, so a file with only a header
                    // yields an empty list.
                    if (iRow > 1)
                    {
                        itemCollection.Add(item);
                    }
                }
                
            }
            return itemCollection;
            
        }
    }
}
