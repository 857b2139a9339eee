using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Linq;

using WelmeTia.Utilities;

namespace HgLoggerPlusUtilities
{
    public static class OfficeTools
    {
        /// <summary>
        /// Generate a Columns object containing the specified col widths for a given sheet.
        /// Column width is in Chars
        /// </summary>
        /// <param name="colWidthDefinitions"></param>
        /// <returns></returns>
        public static Columns? GenerateColumnsFormat(IList<double> colWidthDefinitions)
        {
            // check inputs
            if (colWidthDefinitions == null)
            {
                return null;
            }

            Columns reVal;
            uint i;

            reVal = new Columns();
            for (i = 0; i < colWidthDefinitions.Count; i++)
            {
                uint colIndex;

                colIndex = i + 1u;
                reVal.Append(new OpenXmlElement[] { new Column() { Min = colIndex, Max = colIndex, CustomWidth = true,
                    Width = colWidthDefinitions[(int)i] } });
            }

            return reVal;
        }

        /// <summary>
        /// Generate a Row object from a string list
        /// </summary>
        /// <param name="headerList"></param>
        /// <returns></returns>
        public static Row? GenerateRowOfHeader(IList<string> headerList)
        {
            //check input
            if (headerList == null)
            {
                return null;
            }

            Row reVal;
            Cell cell;

            reVal = new Row();
            for (int i = 0; i < headerList.Count; i++)
            {
                cell = new Cell() { CellValue = new CellValue(headerList[i]), DataType = CellValues.String };

                // add a cell into the row
                reVal.InsertAt(cell, i);
            }

            return reVal;
        }

        public static Cell? GetASensorCellOfDoubleNumber(double input)
        {
            Cell reVal;

            reVal = new Cell()
            {
                CellValue = new CellValue(StringTools.DoubleToString(input, precision: 2, errorOutput: "", cultureInfo: StringTools.GetPeriodDecimalSeparatorCulture()))
            };

            reVal.DataType = (!double.IsNaN(input)) ? CellValues.Number : CellValues.String;

            return reVal;
        }

        /// <summary>
        /// Create Spreadsheet document through <seealso cref="SpreadsheetDocument"/> and
        /// then add WorkbookPart to the spreadsheet document.
        /// Create spreadsheet workbook through <seealso cref="WorkbookPart"/>.
        /// </summary>
        /// <param name="spreadsheetDocument"></param>
        /// <param name="filePath"></param>
        /// <param name="autoSave">set true to auto save the target file once the document is suppose to save to the disk</param>
        /// <returns></returns>
        public static bool CreateASpreadSheetDocument(out SpreadsheetDocument? spreadsheetDocument, string filePath, bool autoSave = true)
        {
            bool reVal = false;

            try
            {

                spreadsheetDocument = SpreadsheetDocument.Create(filePath, SpreadsheetDocumentType.Workbook, autoSave);

                spreadsheetDocument.AddWorkbookPart();
                spreadsheetDocument.WorkbookPart!.Workbook = new Workbook();

                // default sheets element holding all sheets.
                spreadsheetDocument.WorkbookPart.Workbook.AppendChild(new Sheets());

                reVal = true;
            }
            catch(Exception)
            {
                spreadsheetDocument = null;
            }

            return reVal;
        }

        public static void CloseAndCleanSpreadsheetDocument(ref SpreadsheetDocument? spreadsheetDocument)
        {
            spreadsheetDocument?.Close();
            spreadsheetDocument?.Dispose();
            spreadsheetDocument = null;

            GC.Collect();
        }

        public static SpreadsheetDocument? OpenSpreadDocument(out SpreadsheetDocument? spreadsheetDocument, string path, bool isEditable = true)
        {
            try
            {
                spreadsheetDocument = SpreadsheetDocument.Open(path, isEditable);
            }
            catch(Exception)
            {
                spreadsheetDocument = null;
            }

            return spreadsheetDocument;
        }

        /// <summary>
        /// Add a new sheet to current spreadsheet file.
        /// </summary>
        /// <param name="columns"></param>
        /// <param name="spreadsheetDocument"></param>
        /// <param name="sheetId"></param>
        /// <param name="sheetName"></param>
        /// <returns>the "SheetData" which belongs to current worksheet</returns>
        public static SheetData AddANewSheet(SpreadsheetDocument spreadsheetDocument, Columns? columns, int sheetId, string sheetName, 
            out Sheet? sheet)
        {
            //create workbook part
            WorksheetPart worksheetPart;

            worksheetPart = spreadsheetDocument.WorkbookPart!.AddNewPart<WorksheetPart>();

            //create worksheet
            worksheetPart.Worksheet = new Worksheet();
            worksheetPart.Worksheet.AppendChild(columns);

            // create sheetdata part
            worksheetPart.Worksheet.AppendChild(new SheetData());

            //create sheet in workbook
            sheet = new Sheet()
            {
                Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart),
                SheetId = (uint)sheetId,
                Name = sheetName
            };
            spreadsheetDocument.WorkbookPart.Workbook.Sheets!.Append(sheet);

            return worksheetPart.Worksheet.GetFirstChild<SheetData>();
        }
    }
}
