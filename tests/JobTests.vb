Imports System.IO
Imports Bricscad.ApplicationServices
Imports DorveTro
Imports Example.Program
Imports Microsoft.Office.Interop
Imports Teigha.DatabaseServices
Imports Xunit

''' <summary>
''' Each job run as the hosts run it: the CAD program loads the plug-in and runs its commands on the
''' example drawing (TAG, the dynamic DYN, TAG), and the Excel user edits the exported sheet.
''' </summary>
Public Class JobTests
	Private ReadOnly doc As Document = OpenDrawing(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".dwg"))
	Private ReadOnly ins As ObjectId() = Inserts(doc)

	Public Sub New()
		CommandLine.NetLoad(GetType(cMain).Assembly)
	End Sub

	''' <summary>Exports every insert: rows 2 to 4; columns F NR, G TXT, H TYP.</summary>
	Private Function Export() As Excel.Worksheet
		CommandLine.Command("Elements2Excel")
		Return CType(Excel.Application.Running.ActiveWorkbook.ActiveSheet, Excel.Worksheet)
	End Function

	Private Function Tags(definition As ObjectId) As String()
		Return CType(definition.GetObject(OpenMode.ForRead), BlockTableRecord).Select(Function(id) CType(id.GetObject(OpenMode.ForRead), AttributeDefinition).Tag).ToArray()
	End Function

	<Fact>
	Public Sub LoadAndExportWritesTheSelectedInsertsBesideTheDrawing()
		' The workbook's place is taken for a moment, as by a file still locked: the save is tried again.
		Dim xlsx = Path.ChangeExtension(doc.Name, ".xlsx")
		Directory.CreateDirectory(xlsx)
		Dim unlock = Threading.Tasks.Task.Delay(300).ContinueWith(Sub(t) Directory.Delete(xlsx))
		doc.Editor.SetImpliedSelection({ins(0), ins(1)})
		CommandLine.Command("Elements2Excel")
		unlock.Wait()

		Using written As New OfficeOpenXml.ExcelPackage(New FileInfo(Path.ChangeExtension(doc.Name, ".xlsx")))
			Dim sheet = written.Workbook.Worksheets("Daten")
			Dim rows = Enumerable.Range(1, 4).Select(Function(r) String.Join("|", Enumerable.Range(1, 8).Select(Function(c) sheet.Cells(r, c).Text)))
			Assert.Equal({"Blockname|Handle|DWG-Dateiname|freie Spalte|freie Spalte|NR|TXT|TYP",
						  "TAG|" & ins(0).GetObject(OpenMode.ForRead).Handle.ToString() & "|" & doc.Name & "|||1|first|",
						  "DYN|" & ins(1).GetObject(OpenMode.ForRead).Handle.ToString() & "|" & doc.Name & "|||2||pump",
						  "|||||||"}, rows)
			Assert.IsType(Of String)(sheet.Cells("B2").Value)
		End Using
		Dim shown = Excel.Application.Running
		Assert.True(shown.Visible)
		Assert.Equal({3, 1}, {shown.ActiveWindow.SplitColumn, shown.ActiveWindow.SplitRow})
		Assert.True(shown.ActiveWindow.FreezePanes)
	End Sub

	<Fact>
	Public Sub ExportWritesNothingWhenNothingIsSelected()
		Application.DocumentManager.MdiActiveDocument = New Document(Path.ChangeExtension(doc.Name, ".empty.dwg"), New Database)
		CommandLine.Command("Elements2Excel")
		Assert.False(File.Exists(Path.ChangeExtension(doc.Name, ".empty.xlsx")))
	End Sub

	<Fact>
	Public Sub ColumnLettersRunFromAToZZ()
		Assert.Equal({"A", "Z", "AA", "AZ", "ZZ"}, {1, 26, 27, 52, 702}.Select(Function(n) cMain.ExcelCnt(n)))
	End Sub

	<Fact>
	Public Sub OneEditedCellSetsTheAttributeAndAnEmptiedCellBlanksIt()
		Dim sheet = Export()
		Edit(sheet.Range("G4"), "new text")
		Assert.Equal("new text", AttributeText(ins(2), "TXT"))
		Edit(sheet.Range("G4"), Nothing)
		Assert.Equal("", AttributeText(ins(2), "TXT"))
		Assert.Equal("first", AttributeText(ins(0), "TXT"))
	End Sub

	<Fact>
	Public Sub AnEditedRangeIsWrittenBackWholeOrNotAtAll()
		Dim sheet = Export()
		Edit(sheet.Range("F2:G4"), New Object(,) {{"10", "a"}, {"20", Nothing}, {"30", "c"}})
		Assert.Equal({"10", "a", "20", Nothing, "30", "c"}, {AttributeText(ins(0), "NR"), AttributeText(ins(0), "TXT"), AttributeText(ins(1), "NR"), AttributeText(ins(1), "TXT"), AttributeText(ins(2), "NR"), AttributeText(ins(2), "TXT")})

		' No block in column B has the new tag NOPE: that cell is left out, the rest is written.
		Edit(sheet.Range("I1"), "NOPE")
		Edit(sheet.Range("F2:I2"), New Object(,) {{"11", "b", Nothing, "z"}})
		Assert.Equal({"11", "b", Nothing}, {AttributeText(ins(0), "NR"), AttributeText(ins(0), "TXT"), AttributeText(ins(0), "NOPE")})

		' Row 3 now names the model space, which is no block, so the row fails and the whole batch is discarded.
		Edit(sheet.Range("B3"), doc.Database.CurrentSpaceId.GetObject(OpenMode.ForRead).Handle.ToString())
		Edit(sheet.Range("F2:F3"), New Object(,) {{"12"}, {"22"}})
		Assert.Equal("11", AttributeText(ins(0), "NR"))

		' With one block exported, its handle column B2:B2 is a single cell.
		doc.Editor.SetImpliedSelection({ins(2)})
		Edit(Export().Range("F2:G2"), New Object(,) {{"31", "e"}})
		Assert.Equal({"31", "e"}, {AttributeText(ins(2), "NR"), AttributeText(ins(2), "TXT")})
	End Sub

	<Fact>
	Public Sub DeleteMarkerErasesTheAttributeAndItsDefinition()
		Dim sheet = Export()
		Edit(sheet.Range("G2"), "%%delete%%")
		Assert.Null(AttributeText(ins(0), "TXT"))
		Assert.Equal({"NR"}, Tags(CType(ins(0).GetObject(OpenMode.ForRead), BlockReference).BlockTableRecord))
		Assert.Equal("third", AttributeText(ins(2), "TXT"))

		' Retyped, it has no definition left to be made from and is left out; later edits still go through.
		Edit(sheet.Range("G2"), "back")
		Edit(sheet.Range("G4"), "changed")
		Assert.Equal({Nothing, "changed"}, {AttributeText(ins(0), "TXT"), AttributeText(ins(2), "TXT")})
	End Sub

	<Fact>
	Public Sub AValueUnderAMissingTagCreatesTheAttributeFromTheFirstBlockThatHasIt()
		Dim sheet = Export()
		Edit(sheet.Range("H2"), "valve")
		Assert.Equal("valve", AttributeText(ins(0), "TYP"))
		Dim insert = CType(ins(0).GetObject(OpenMode.ForRead), BlockReference)
		Assert.Equal({"NR", "TXT", "TYP"}, Tags(insert.BlockTableRecord))
		Using ta = doc.TransactionManager.StartTransaction()
			Dim att = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(ta, ins(0), "TYP", OpenMode.ForRead)
			Assert.Equal({100.0, 45.0}, {att.Position.X, att.Position.Y})
		End Using
	End Sub

	<Fact>
	Public Sub DoubleClickZoomsAroundTheBlockOfTheRow()
		Dim sheet = Export()
		Dim excelApp = Excel.Application.Running
		Dim cad = CType(Application.AcadApplication, BricscadApp.AcadApplication)
		sheet.Range("C2").Activate()
		excelApp.DoubleClick()
		Assert.Equal({80.0, 30.0, 120.0, 70.0}, {cad.ZoomLowerLeft(0), cad.ZoomLowerLeft(1), cad.ZoomUpperRight(0), cad.ZoomUpperRight(1)})

		sheet.Range("C1").Activate()
		excelApp.DoubleClick()
		Assert.Equal({80.0, 30.0, 120.0, 70.0}, {cad.ZoomLowerLeft(0), cad.ZoomLowerLeft(1), cad.ZoomUpperRight(0), cad.ZoomUpperRight(1)})
	End Sub

	<Fact>
	Public Sub CommandTWritesHugoOnTheDiagonal()
		Dim sheet = Export()
		CommandLine.Command("T")
		Assert.Equal({"hugo", "hugo", "hugo", "hugo"}, {"A1", "B2", "C3", "D4"}.Select(Function(a) sheet.Range(a).Text))
	End Sub
End Class
