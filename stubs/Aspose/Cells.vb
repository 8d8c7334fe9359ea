' Stands in for Aspose.Cells (Workbook, Worksheets, rows and columns): the workbook is held as .xlsx (DocumentFormat.OpenXml; other formats are first turned into .xlsx by LibreOffice) and saved in other formats through LibreOffice.
Imports DocumentFormat.OpenXml.Packaging
Imports S = DocumentFormat.OpenXml.Spreadsheet

Namespace Aspose.Cells

    Public Enum SaveFormat
        CSV = 1
        Xlsx = 6
        Excel97To2003 = 5
        Html = 12
        MHtml = 17
        Pdf = 13
        Xps = 14
        ODS = 16
    End Enum

    ''' <summary>A spreadsheet workbook, edited in memory as .xlsx.</summary>
    Public Class Workbook
        Implements IDisposable

        Friend Stream As IO.MemoryStream
        Friend Package As SpreadsheetDocument

        Public Sub New(file As String)
            If Not IO.File.Exists(file) Then Throw New IO.FileNotFoundException("File not found", file)
            Dim ab As Byte()
            Select Case IO.Path.GetExtension(file).ToLower
                Case ".xlsx", ".xlsm", ".xltx", ".xltm"
                    ab = IO.File.ReadAllBytes(file)
                Case Else
                    ab = Aspose.Office.ConvertToBytes(file, "xlsx:Calc MS Excel 2007 XML")
            End Select
            Stream = New IO.MemoryStream
            Stream.Write(ab, 0, ab.Length)
            Package = SpreadsheetDocument.Open(Stream, True)
            If Package.DocumentType <> DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook Then Package.ChangeDocumentType(DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
        End Sub

        Public ReadOnly Property Worksheets As WorksheetCollection
            Get
                Return New WorksheetCollection(Me)
            End Get
        End Property

        Private Function Bytes() As Byte()
            Package.Save()
            Package.Dispose()
            Dim ab As Byte() = Stream.ToArray
            Stream = New IO.MemoryStream
            Stream.Write(ab, 0, ab.Length)
            Package = SpreadsheetDocument.Open(Stream, True)
            Return ab
        End Function

        Public Sub Save(fileName As String, saveFormat As SaveFormat)
            Dim ab As Byte() = Bytes()
            If saveFormat = SaveFormat.Xlsx Then
                IO.File.WriteAllBytes(fileName, ab)
                Return
            End If
            Dim sFilter As String
            If saveFormat = SaveFormat.MHtml Then
                Dim sTmpBook As String = Aspose.Office.TempName("xlsx")
                Try
                    IO.File.WriteAllBytes(sTmpBook, ab)
                    IO.File.WriteAllBytes(fileName, Aspose.Office.ConvertToMhtml(sTmpBook, "html:HTML (StarCalc)"))
                Finally
                    Aspose.Office.DeleteQuietly(sTmpBook)
                End Try
                Return
            End If
            Select Case saveFormat
                Case SaveFormat.Pdf : sFilter = "pdf:calc_pdf_Export"
                Case SaveFormat.Html : sFilter = "html:HTML (StarCalc)"
                Case SaveFormat.CSV : sFilter = "csv:Text - txt - csv (StarCalc):44,34,76"
                Case SaveFormat.Excel97To2003 : sFilter = "xls:MS Excel 97"
                Case SaveFormat.ODS : sFilter = "ods:calc8"
                ' Xps, and any format not listed above, throws here. Aspose.Cells can save a
                ' workbook as XPS.
                Case Else : Throw New NotSupportedException("Saving a workbook as " & saveFormat.ToString & " is not available.")
            End Select
            Dim sTmp As String = Aspose.Office.TempName("xlsx")
            Try
                IO.File.WriteAllBytes(sTmp, ab)
                Aspose.Office.Convert(sTmp, sFilter, fileName)
            Finally
                Aspose.Office.DeleteQuietly(sTmp)
            End Try
        End Sub

        Public Sub Save(fileName As String)
            ' Only a .pdf extension picks PDF in this stub, and every other name, including .xls
            ' and .csv, gets .xlsx bytes. Aspose.Cells chooses the save format from the file
            ' extension.
            Save(fileName, If(IO.Path.GetExtension(fileName).ToLower = ".pdf", SaveFormat.Pdf, SaveFormat.Xlsx))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Package IsNot Nothing Then Package.Dispose()
            Package = Nothing
        End Sub
    End Class

    Public Class WorksheetCollection
        Private ReadOnly mBook As Workbook
        Friend Sub New(book As Workbook)
            mBook = book
        End Sub
        Private ReadOnly Property Sheets As List(Of S.Sheet)
            Get
                Return mBook.Package.WorkbookPart.Workbook.Sheets.Elements(Of S.Sheet).ToList
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Sheets.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Worksheet
            Get
                Return New Worksheet(mBook, Sheets(index))
            End Get
        End Property
        Public Sub RemoveAt(name As String)
            Dim oSheet As S.Sheet = Sheets.First(Function(s) s.Name.Value = name)
            Dim wp As WorkbookPart = mBook.Package.WorkbookPart
            Dim oPart As OpenXmlPart = wp.GetPartById(oSheet.Id.Value)
            oSheet.Remove()
            wp.DeletePart(oPart)
            Dim oDefined = wp.Workbook.DefinedNames
            If oDefined IsNot Nothing Then
                For Each d In oDefined.Elements(Of S.DefinedName).ToList
                    If d.Text.Contains(name & "!") OrElse d.Text.Contains("'" & name & "'!") Then d.Remove()
                Next
            End If
        End Sub
        Public Sub RemoveAt(index As Integer)
            RemoveAt(Sheets(index).Name.Value)
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly mBook As Workbook
        Private ReadOnly mSheet As S.Sheet
        Friend Sub New(book As Workbook, sheet As S.Sheet)
            mBook = book
            mSheet = sheet
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return mSheet.Name.Value
            End Get
        End Property
        Public ReadOnly Property Cells As Cells
            Get
                Dim oPart As WorksheetPart = DirectCast(mBook.Package.WorkbookPart.GetPartById(mSheet.Id.Value), WorksheetPart)
                Return New Cells(oPart.Worksheet.GetFirstChild(Of S.SheetData))
            End Get
        End Property
    End Class

    ''' <summary>The cells of a sheet; rows and columns are numbered from 0.</summary>
    Public Class Cells
        Friend ReadOnly Data As S.SheetData
        Friend Sub New(data As S.SheetData)
            Me.Data = data
        End Sub
        Public ReadOnly Property Rows As RowCollection
            Get
                Return New RowCollection(Me)
            End Get
        End Property
        Public ReadOnly Property Columns As ColumnCollection
            Get
                Return New ColumnCollection(Me)
            End Get
        End Property

        Friend Shared Function ColumnIndex(sRef As String) As Integer
            Dim n As Integer = 0
            For Each ch As Char In sRef
                If Not Char.IsLetter(ch) Then Exit For
                n = n * 26 + (AscW(Char.ToUpper(ch)) - 64)
            Next
            Return n - 1
        End Function

        Friend Shared Function ColumnName(index As Integer) As String
            Dim s As String = String.Empty
            index += 1
            While index > 0
                Dim m As Integer = (index - 1) Mod 26
                s = ChrW(65 + m) & s
                index = (index - m - 1) \ 26
            End While
            Return s
        End Function
    End Class

    Public Class RowCollection
        Private ReadOnly mCells As Cells
        Friend Sub New(cells As Cells)
            mCells = cells
        End Sub
        ''' <summary>The rows up to the last one that holds a cell.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Dim oRows = mCells.Data.Elements(Of S.Row).ToList
                If oRows.Count = 0 Then Return 0
                Return CInt(oRows.Max(Function(r) r.RowIndex.Value))
            End Get
        End Property
        ''' <summary>Deletes a row and moves the rows below it up.</summary>
        Public Sub RemoveAt(index As Integer)
            Dim iRow As UInteger = CUInt(index + 1)
            For Each r As S.Row In mCells.Data.Elements(Of S.Row).ToList
                If r.RowIndex.Value = iRow Then
                    r.Remove()
                ElseIf r.RowIndex.Value > iRow Then
                    r.RowIndex = r.RowIndex.Value - 1UI
                    For Each c As S.Cell In r.Elements(Of S.Cell)
                        If c.CellReference IsNot Nothing Then c.CellReference = Cells.ColumnName(Cells.ColumnIndex(c.CellReference.Value)) & r.RowIndex.Value.ToString
                    Next
                End If
            Next
        End Sub
    End Class

    Public Class ColumnCollection
        Private ReadOnly mCells As Cells
        Friend Sub New(cells As Cells)
            mCells = cells
        End Sub
        ''' <summary>The columns up to the last one that holds a cell.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Dim n As Integer = 0
                For Each c As S.Cell In mCells.Data.Descendants(Of S.Cell)
                    If c.CellReference IsNot Nothing Then n = Math.Max(n, Cells.ColumnIndex(c.CellReference.Value) + 1)
                Next
                Return n
            End Get
        End Property
        ''' <summary>Deletes a column and moves the columns to its right left.</summary>
        Public Sub RemoveAt(index As Integer)
            For Each r As S.Row In mCells.Data.Elements(Of S.Row)
                For Each c As S.Cell In r.Elements(Of S.Cell).ToList
                    If c.CellReference Is Nothing Then Continue For
                    Dim i As Integer = Cells.ColumnIndex(c.CellReference.Value)
                    If i = index Then
                        c.Remove()
                    ElseIf i > index Then
                        c.CellReference = Cells.ColumnName(i - 1) & r.RowIndex.Value.ToString
                    End If
                Next
            Next
        End Sub
    End Class

End Namespace

