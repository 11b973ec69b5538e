' Does the hosts' part: holds a drawing in the CAD stand-in, loads the plug-in as the CAD program
' does, runs its commands, and acts as the user of Excel.
Imports System.IO
Imports Bricscad.ApplicationServices
Imports Microsoft.Office.Interop
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Module Program
	''' <summary>
	''' Opens a drawing of three inserts: two of block TAG (NR, TXT) and, between them, the anonymous
	''' copy *U1 of the dynamic block DYN (NR, TYP). Each insert's extents diagonal is 10.
	''' </summary>
	Public Function OpenDrawing(path As String) As Document
		Dim db As New Database
		Dim tag = Define(db, "TAG", "NR", "TXT")
		Dim anonymous = Define(db, "*U1", "NR", "TYP")
		anonymous.DynamicBlockTableRecord = Define(db, "DYN", "NR", "TYP").ObjectId
		Insert(tag, New Point3d(100, 50, 0), "1", "first")
		Insert(anonymous, New Point3d(200, 50, 0), "2", "pump")
		Insert(tag, New Point3d(300, 50, 0), "3", "third")
		Application.DocumentManager.MdiActiveDocument = New Document(IO.Path.GetFullPath(path), db)
		Return Application.DocumentManager.MdiActiveDocument
	End Function

	Private Function Define(db As Database, name As String, ParamArray tags As String()) As BlockTableRecord
		Dim btr As New BlockTableRecord With {.Name = name}
		db.Add(btr)
		For i = 0 To tags.Length - 1
			btr.AppendEntity(New AttributeDefinition With {.Tag = tags(i), .Position = New Point3d(0, -5 * i, 0), .Height = 2.5})
		Next
		Return btr
	End Function

	Private Sub Insert(btr As BlockTableRecord, pos As Point3d, ParamArray values As String())
		Dim ins As New BlockReference(pos, btr.ObjectId) With {.GeometricExtents = New Extents3d(pos, New Point3d(pos.X + 6, pos.Y + 8, 0))}
		CType(btr.Database.CurrentSpaceId.GetObject(OpenMode.ForWrite), BlockTableRecord).AppendEntity(ins)
		Dim defs = btr.ToArray()
		For i = 0 To defs.Length - 1
			Dim att As New AttributeReference
			att.SetAttributeFromBlock(CType(defs(i).GetObject(OpenMode.ForRead), AttributeDefinition), ins.BlockTransform)
			att.TextString = values(i)
			ins.AttributeCollection.AppendAttribute(att)
		Next
	End Sub

	''' <summary>The inserts in model space.</summary>
	Public Function Inserts(doc As Document) As ObjectId()
		Return CType(doc.Database.CurrentSpaceId.GetObject(OpenMode.ForRead), BlockTableRecord).ToArray()
	End Function

	''' <summary>The text of the insert's attribute under the tag, as the drawing holds it; Nothing where it has none.</summary>
	Public Function AttributeText(insert As ObjectId, tag As String) As String
		Using ta = Application.DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction()
			Dim att = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(ta, insert, tag, OpenMode.ForRead)
			Return att?.TextString
		End Using
	End Function

	''' <summary>Sets cells as the Excel user does, then lets the plug-in's queued write-back run.</summary>
	Public Sub Edit(range As Excel.Range, value As Object)
		range.Value = value
		Windows.Forms.Application.DoEvents()
	End Sub

	Sub Main()
		Dim doc = OpenDrawing("example.dwg")
		Dim ins = Inserts(doc)
		CommandLine.NetLoad(Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DorveTro.dll")))
		doc.Editor.SetImpliedSelection({ins(0), ins(1)})
		CommandLine.Command("Elements2Excel")

		Console.WriteLine("Sheet Daten of " & Path.ChangeExtension(doc.Name, ".xlsx") & ":")
		Using written As New OfficeOpenXml.ExcelPackage(New FileInfo(Path.ChangeExtension(doc.Name, ".xlsx")))
			Dim sheet = written.Workbook.Worksheets("Daten")
			For r = 1 To sheet.Dimension.End.Row
				Dim row = r
				Console.WriteLine(String.Join(" | ", Enumerable.Range(1, sheet.Dimension.End.Column).Select(Function(c) sheet.Cells(row, c).Text)))
			Next
		End Using

		Dim excel = Microsoft.Office.Interop.Excel.Application.Running
		Dim daten = CType(excel.ActiveWorkbook.ActiveSheet, Excel.Worksheet)
		Edit(daten.Range("G2"), "edited in Excel")
		Console.WriteLine("G2 set in Excel; TXT of the first insert in the drawing: " & AttributeText(ins(0), "TXT"))

		daten.Range("A3").Activate()
		excel.DoubleClick()
		Dim cad = CType(Application.AcadApplication, BricscadApp.AcadApplication)
		Console.WriteLine("Double-click on row 3 zooms to ({0}, {1}) - ({2}, {3})", cad.ZoomLowerLeft(0), cad.ZoomLowerLeft(1), cad.ZoomUpperRight(0), cad.ZoomUpperRight(1))

		CommandLine.Command("T")
		Windows.Forms.Application.DoEvents()
		Console.WriteLine("After T: " & String.Join(", ", {"A1", "B2", "C3", "D4"}.Select(Function(a) a & "=" & daten.Range(a).Text)))
	End Sub
End Module
