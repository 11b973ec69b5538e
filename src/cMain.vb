' Exports the attributes of selected block references in the active drawing to an .xlsx beside it,
' opens that workbook in Excel, and writes cell edits made there back into the drawing. The
' Elements2Excel command builds one row per block (handle in column B, one column per attribute
' tag), saves the file and assigns tExcelApp so that Excel's sheet events reach this class. Sheet
' changes are queued through a hidden form onto the command's thread, where SheetChangeSync turns
' cells into handle/tag/value triples and SetValList or SetVal2 writes them in one transaction.
' Double-clicking a row zooms the drawing to that block. The shared ExportRunning flag keeps
' export and write-back from overlapping, and MaxRow from the last export bounds the handle column
' that later edits read.
#Region "Imports"

Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports System.Management
Imports System.Management.ManagementBaseObject
Imports System.Reflection
Imports System.Runtime

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Office.Interop

Imports Teigha.DatabaseServices
Imports TD_Mgd	'Runtime
Imports Teigha.Runtime
Imports Teigha.ApplicationServices
Imports Teigha.Geometry

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports BricscadDb	'auch im Imports-Verweis in Project Properties hinzugefügt!
#End Region

''' <summary>
''' Registered with the host as an extension application; its instance fields carry the Excel
''' connection and the pending edits between the commands and the Excel event handlers.
''' </summary>
Public Class cMain
	Implements Teigha.Runtime.IExtensionApplication

	' # Konstanten für das Bering der "Excel" Applikation in den Vodergrund
	Public Const SW_RESTORE = 9
	Public Const SW_SHOW = 5
	''' <summary>
	''' Managed thread id of the thread that ran the last export; SetValList prints it next to its
	''' own thread id as a trace of which thread writes back.
	''' </summary>
	Private threadID As Integer

	<DllImport("Brx12.DLL", EntryPoint:="acutPrintf", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
	Private Shared Function acutPrintf(ByVal str As String) As IntPtr
	End Function

	Public Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As Integer) As Integer
	Public Declare Auto Function FindWindow Lib "user32.dll" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
	''' <summary>
	''' Declared WithEvents, so the Handles clauses below fire for whichever Excel instance this
	''' field points to; assigning it in ExpElements is what connects sheet edits and double-clicks
	''' to the drawing.
	''' </summary>
	Private WithEvents tExcelApp As Microsoft.Office.Interop.Excel.Application
	''' <summary>
	''' Path of Debug.txt next to the assembly, set by ExpElements; exceptions and single-cell
	''' change notes are appended there.
	''' </summary>
	Private DebugFile As String

	Public Declare Function IsIconic Lib "user32.dll" (ByVal hwnd As Integer) As Boolean
	Public Declare Function ShowWindow Lib "user32.dll" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer

	''' <summary>
	''' Finds Excel's main window by class XLMAIN and the exact title "&lt;caption of the first
	''' workbook window&gt; - Excel"; a window titled any other way is not found and nothing
	''' happens. A found window is activated, then restored if minimized or shown otherwise. Any
	''' lookup or COM error is swallowed so the export still finishes.
	''' </summary>
	Shared Sub BringExcelWindowToFront(ByVal xlBook As Excel._Workbook)
		Try
			Dim lHwnd As Integer
			lHwnd = FindWindow("XLMAIN", xlBook.Windows.Item(1).Caption & " - Excel")
			If lHwnd > 0 Then
				SetForegroundWindow(lHwnd)
				If IsIconic(lHwnd) Then
					ShowWindow(lHwnd, SW_RESTORE)
				Else
					ShowWindow(lHwnd, SW_SHOW)
				End If
			End If
		Catch ex As Exception
			' # Nothing to do here...
		End Try
	End Sub

#Region "IExtensionApplication Member"

	''' <summary>
	''' Nothing is prepared at load; the commands and handlers create their state on first use.
	''' </summary>
	Public Sub Initialize() Implements Teigha.Runtime.IExtensionApplication.Initialize

	End Sub

	Public Sub Terminate() Implements Teigha.Runtime.IExtensionApplication.Terminate

	End Sub

#End Region

#Region "BETA Befehle"

	Public Shared AcadAppCOM As BricscadApp.AcadApplication = Nothing
	Private pAcadInteropHandler As cAcadInterop = Nothing

	''' <summary>
	''' Parallel lists of pending write-backs: entry i of HandleList, AttNames and newvalues
	''' together forms one handle/tag/value triple. allHandles holds every handle from column B so
	''' SetValList can find a template block for a missing attribute.
	''' </summary>
	Dim HandleList As New System.Collections.Specialized.StringCollection
	Dim AttNames As New System.Collections.Specialized.StringCollection
	Dim newvalues As New System.Collections.Specialized.StringCollection
	Dim allHandles As New System.Collections.Specialized.StringCollection

	''' <summary>
	''' Last sheet row written by the export, which is 1 when the selection held no block reference;
	''' the change handlers read handles from B2 down to this row.
	''' </summary>
	Dim MaxRow As Integer = 0
	''' <summary>
	''' Guard shared by export and write-back: while True, SheetChange events are dropped and
	''' TimerReached does nothing, so no drawing write starts during an export or another
	''' write-back.
	''' </summary>
	Friend Shared ExportRunning As Boolean = False
	Friend WithEvents AcadDocED As Bricscad.EditorInput.Editor

	''' <summary>
	''' Applies the pending field lists only once no export or write-back is running; until then
	''' each elapse does nothing. The timer is stopped and released first so the lists are applied a
	''' single time.
	''' </summary>
	Public Sub TimerReached(sender As Object, e As System.Timers.ElapsedEventArgs) Handles pTimer.Elapsed
		If ExportRunning = False Then
			pTimer.Stop()
			pTimer.Dispose()
			pTimer = Nothing
			SetValList(HandleList, AttNames, newvalues, allHandles)
		End If
	End Sub
	Private WithEvents pTimer As System.Timers.Timer = Nothing
	Dim isRegistered As Boolean = False

	Friend Shared tExcelWorkBook As Microsoft.Office.Interop.Excel.Workbook
	Friend Shared tExcelSheet As Microsoft.Office.Interop.Excel.Worksheet
	''' <summary>
	''' Hidden form used only as a marshalling target: BeginInvoke on it runs work on the thread
	''' that created it.
	''' </summary>
	Private Shared FakeThreadform As System.Windows.Forms.Form

	''' <summary>
	''' Registered for unhandled exceptions in the app domain; the body only reassigns its argument,
	''' so such exceptions are neither logged nor handled here.
	''' </summary>
	Public Sub exep(sender As Object, e As UnhandledExceptionEventArgs)
		e = e
	End Sub

	Friend Shared AcadDoc As Bricscad.ApplicationServices.Document
	<Teigha.Runtime.CommandMethod("Elements2Excel", CommandFlags.UsePickSet Or CommandFlags.Session)>
	Public Sub ExpElements()
		' Show followed by Hide forces the form's window handle to exist, which BeginInvoke needs;
		' it is created on the thread running this command, so queued sheet changes later run
		' there too.
		If Not FakeThreadform Is Nothing Then FakeThreadform.Dispose()
		FakeThreadform = New System.Windows.Forms.Form
		FakeThreadform.Show() : FakeThreadform.Hide()

		' Cleared so a workbook from an earlier run is not reused; it is looked up again after the
		' file is saved.
		tExcelWorkBook = Nothing : tExcelSheet = Nothing

		DebugFile = String.Concat(My.Application.Info.DirectoryPath, "\Debug.txt")

		Dim docLock As Bricscad.ApplicationServices.DocumentLock = Nothing
		Dim ta As Transaction = Nothing
		Try
			' Set first so that Excel changes raised while the sheet is built, saved and reopened
			' are not written back; the Finally block clears it again.
			ExportRunning = True

			threadID = System.Threading.Thread.CurrentThread.ManagedThreadId
			TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcConnect()

			' Removing before adding keeps the handler registered once, however often the command
			' runs.
			RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf exep
			AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf exep
			AcadDoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
			AcadDocED = AcadDoc.Editor

			' The lock and transaction stay open until Finally and cover all reads of block
			' references, definitions and attributes.
			docLock = AcadDoc.LockDocument

			Dim AcadDocName As String = AcadDoc.Name

			ta = AcadDoc.Database.TransactionManager.StartTransaction

			' Blocks picked before the command are used; only when none are picked is the user
			' prompted for a selection.
			Dim res As PromptSelectionResult = AcadDoc.Editor.SelectImplied()

			If res.Value Is Nothing OrElse res.Value.Count = 0 Then
				res = AcadDoc.Editor.GetSelection()
			End If

			If Not res.Value Is Nothing AndAlso res.Value.Count > 0 Then
				Dim BlockCollection As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(res.Value, ta, OpenMode.ForRead)

				' # Existenz der Exceldatei checken und die Datei neu anlegen...
				Dim tFile As System.IO.FileInfo
				' The workbook path is the drawing path with its extension swapped, so plan.dwg
				' becomes plan.xlsx in the same folder; the package is built from scratch and
				' overwrites that file, not merged into it.
				tFile = New FileInfo(AcadDocName.Replace(System.IO.Path.GetExtension(AcadDocName), ".xlsx"))
				Dim tExcelPack As New OfficeOpenXml.ExcelPackage
				' # Sheet findne, falls nicht vorhanden dann neues anfügen
				Dim sheet As OfficeOpenXml.ExcelWorksheet = Nothing
				' The package starts empty, so the sheet Daten is added here.
				If tExcelPack.Workbook.Worksheets.Any(Function(ws) ws.Name = "Daten") Then
					sheet = tExcelPack.Workbook.Worksheets("Daten")
				Else
					sheet = tExcelPack.Workbook.Worksheets.Add("Daten")
				End If

				' Maps each attribute tag to its column letter. StringDictionary stores keys in
				' lower case, so tags differing only in case share one column.
				Dim diAttNames As New System.Collections.Specialized.StringDictionary
				' spCnt is the last used column number; columns A to E hold the fixed fields, so
				' the first tag found goes to column 6, which is F. zeCnt is the last used row,
				' row 1 being the header.
				Dim spCnt As Integer = 5
				Dim zeCnt As Integer = 1

				diAttNames.Add("XXCOLHEADXX", ExcelCnt(1))

				' # Legende erstellen
				sheet.Cells("A1").Value = "Blockname"
				sheet.Cells("A1").Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid
				sheet.Cells("A1").Style.Fill.BackgroundColor.SetColor(Drawing.Color.DarkGray)

				sheet.Cells("B1").Value = "Handle"
				sheet.Cells("B1").Style.Numberformat.Format = "@"
				sheet.Cells("B1").Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid
				sheet.Cells("B1").Style.Fill.BackgroundColor.SetColor(Drawing.Color.DarkGray)

				sheet.Cells("C1").Value = "DWG-Dateiname"
				sheet.Cells("C1").Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid
				sheet.Cells("C1").Style.Fill.BackgroundColor.SetColor(Drawing.Color.DarkGray)

				sheet.Cells("D1").Value = "freie Spalte"
				sheet.Cells("D1").Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid
				sheet.Cells("D1").Style.Fill.BackgroundColor.SetColor(Drawing.Color.DarkGray)

				sheet.Cells("E1").Value = "freie Spalte"
				sheet.Cells("E1").Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid
				sheet.Cells("E1").Style.Fill.BackgroundColor.SetColor(Drawing.Color.DarkGray)


				' Example: a first block with tags NR and TYP fills columns F and G; a later block
				' with TYP and LEN reuses G and adds H. Columns follow first appearance, and a
				' block lacking a tag leaves that cell empty.
				For Each itx As Teigha.DatabaseServices.Entity In BlockCollection
					If TypeOf itx Is BlockReference Then
						Dim it As Teigha.DatabaseServices.BlockReference = CType(itx, Teigha.DatabaseServices.BlockReference)
						' Only block references with a name other than *MODEL_SPACE get a row; any
						' other selected entity is passed over.
						If it.Name.ToUpper <> "*MODEL_SPACE" AndAlso it.Name <> String.Empty Then
							Dim bName As String = ""
							Dim varBtr As Teigha.DatabaseServices.BlockTableRecord
							' A dynamic block reference can point to an anonymous block, so the
							' name of its dynamic block definition is written instead.
							If it.IsDynamicBlock Then
								varBtr = CType(ta.GetObject(it.DynamicBlockTableRecord, OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord)
								bName = varBtr.Name
							Else
								bName = it.Name
							End If
							zeCnt += 1

							' # Zeile anlegen, eine Zeile pro Block
							sheet.Cells("A" & zeCnt).Value = bName
							sheet.Cells("A" & zeCnt).Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid
							sheet.Cells("A" & zeCnt).Style.Fill.BackgroundColor.SetColor(Drawing.Color.DarkGray)

							' The handle, stored as text, is the key the change and double-click
							' handlers later use to find this block again.
							sheet.Cells("B" & zeCnt).Value = it.Handle.ToString
							sheet.Cells("B" & zeCnt).Style.Numberformat.Format = "@"
							sheet.Cells("B" & zeCnt).Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid
							sheet.Cells("B" & zeCnt).Style.Fill.BackgroundColor.SetColor(Drawing.Color.DarkGray)

							sheet.Cells("C" & zeCnt).Value = AcadDocName
							sheet.Cells("C" & zeCnt).Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid
							sheet.Cells("C" & zeCnt).Style.Fill.BackgroundColor.SetColor(Drawing.Color.DarkGray)

							Dim attColl As AttributeCollection = it.AttributeCollection
							' # Atttributnamen sammeln
							For Each attF In attColl
								Dim EntitiID As ObjectId = CType(attF, ObjectId)
								Dim attref As AttributeReference = CType(ta.GetObject(EntitiID, OpenMode.ForRead), AttributeReference)

								Dim SpCode As String
								If diAttNames.ContainsKey(attref.Tag) Then
									SpCode = diAttNames(attref.Tag)
								Else
									spCnt += 1
									SpCode = ExcelCnt(spCnt)
									diAttNames.Add(attref.Tag, SpCode)

									sheet.Cells(SpCode & 1).Value = attref.Tag
									sheet.Cells(SpCode & 1).Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid
									sheet.Cells(SpCode & 1).Style.Fill.BackgroundColor.SetColor(Drawing.Color.DarkGray)
								End If

								sheet.Cells(SpCode & zeCnt).Value = attref.TextString
								sheet.Cells(SpCode & zeCnt).Style.Numberformat.Format = "@"
								sheet.Cells(SpCode & zeCnt).Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid
								sheet.Cells(SpCode & zeCnt).Style.Fill.BackgroundColor.SetColor(Drawing.Color.LightGray)

							Next
						End If
					End If
				Next
				' Kept for the change handlers, which read handles from B2 down to this row.
				MaxRow = zeCnt

				' Autofit covers columns A through ZZ, the span ExcelCnt can name.
				sheet.Cells("A:ZZ").AutoFitColumns()
				Try
					' GetObject attaches to an Excel that is already running; with none running it
					' throws and the Catch leaves both references Nothing. A workbook matches when
					' its name without extension equals the drawing's, whatever its folder.
					tExcelApp = CType(GetObject(, "Excel.Application"), Excel.Application)
					' #Auflistung aller Mappen; um die mit der Textdatei assoziierte Arbeitmappe zu finden
					For i = 1 To tExcelApp.Workbooks.Count
						If System.IO.Path.GetFileNameWithoutExtension(tExcelApp.Workbooks.Item(i).Name) = System.IO.Path.GetFileNameWithoutExtension(AcadDocName) Then
							tExcelWorkBook = tExcelApp.Workbooks.Item(i)
						End If
					Next

				Catch ex As Exception
					tExcelApp = Nothing
					tExcelWorkBook = Nothing
				End Try

				' An open copy of the workbook would lock the file, so it is saved and closed
				' before the package overwrites it.
				If Not tExcelApp Is Nothing Then
					If Not tExcelWorkBook Is Nothing Then
						'# Mappe speichern
						tExcelWorkBook.Save()
						tExcelWorkBook.Close()
					End If
					tExcelWorkBook = Nothing
				End If
				' # Wenn Excel noch lädt ein paar Sekunden pausieren
				' A file still locked is tried again for about 5 seconds; then the export stops with
				' the error.
				Dim saved As Boolean = False
				Dim saveTries As Integer = 0
				Do
					saved = False
					Try
						' The pause comes before every attempt, the first one included.
						System.Threading.Thread.Sleep(50)
						tExcelPack.SaveAs(tFile)
						saved = True
					Catch ex As Exception
						saveTries += 1
						If saveTries = 100 Then Throw
					End Try
				Loop Until saved
				tExcelPack.Dispose()

				' With no Excel found earlier, a new instance is started and GetObject then
				' fetches a running one to make visible; if that lookup fails, another new
				' instance is used instead.
				If tExcelApp Is Nothing Then
					tExcelApp = New Microsoft.Office.Interop.Excel.Application
					Try
						tExcelApp = CType(GetObject(, "Excel.Application"), Excel.Application)
						tExcelApp.Visible = True
						' #Auflistung aller Mappen; um die mit der Textdatei assoziierte Arbeitmappe zu finden
						For i = 1 To tExcelApp.Workbooks.Count
							If System.IO.Path.GetFileNameWithoutExtension(tExcelApp.Workbooks.Item(i).Name) = System.IO.Path.GetFileNameWithoutExtension(AcadDocName) Then
								tExcelWorkBook = tExcelApp.Workbooks.Item(i)
							End If
						Next
					Catch ex As Exception
						tExcelApp = New Microsoft.Office.Interop.Excel.Application
					End Try
				End If

				' The freshly written .xlsx is tried first; an .xls beside the drawing is opened
				' only where no .xlsx exists.
				If Not (tExcelApp Is Nothing) And (tExcelWorkBook Is Nothing) Then
					If IO.File.Exists(AcadDocName.Replace(System.IO.Path.GetExtension(AcadDocName), ".xlsx")) Then
						tExcelWorkBook = tExcelApp.Workbooks.Open(AcadDocName.Replace(System.IO.Path.GetExtension(AcadDocName), ".xlsx"), ReadOnly:=False, IgnoreReadOnlyRecommended:=True)
					ElseIf IO.File.Exists(AcadDocName.Replace(System.IO.Path.GetExtension(AcadDocName), ".xls")) Then
						tExcelWorkBook = tExcelApp.Workbooks.Open(AcadDocName.Replace(System.IO.Path.GetExtension(AcadDocName), ".xls"), ReadOnly:=False, IgnoreReadOnlyRecommended:=True)
					End If
				End If
				' If no workbook was found or opened, this line throws and the export ends with
				' the error in Debug.txt.
				tExcelSheet = CType(tExcelWorkBook.ActiveSheet, Excel.Worksheet)

				' # Excel nach vorne holen
				tExcelApp.Visible = True

				BringExcelWindowToFront(tExcelWorkBook)

				' # Kopfzeile im sichtbaren Bereich halten
				tExcelApp.ActiveWindow.SplitColumn = 3
				tExcelApp.ActiveWindow.SplitRow = 1
				tExcelApp.ActiveWindow.FreezePanes = True

			End If

			' The drawing was only read, so the transaction is aborted rather than committed.
			ta.Abort()

		Catch ex As Exception
			' Errors are only appended to Debug.txt; the user sees no message.
			System.IO.File.AppendAllText(DebugFile, ex.ToString)
		Finally
			If Not ta Is Nothing Then
				ta.Dispose()
			End If

			If Not docLock Is Nothing Then
				docLock.Dispose()
			End If

			ExportRunning = False
		End Try
	End Sub

	''' <summary>
	''' Works on the sheet left in tExcelSheet by Elements2Excel and throws if that has not run yet.
	''' Value2 of a multi-cell range is a 1-based two-dimensional array, so the writes fill A1, B2,
	''' C3 and D4 before the block is written back in one assignment.
	''' </summary>
	<Teigha.Runtime.CommandMethod("T", CommandFlags.UsePickSet)>
	Public Sub ExcelTest()
		Dim xlVals As Object = tExcelSheet.UsedRange.Value2
		xlVals = tExcelSheet.Range("A:A").Value2
		xlVals = tExcelSheet.Range("A1:Z6").Value2
		xlVals(1, 1) = "hugo"
		xlVals(2, 2) = "hugo"
		xlVals(3, 3) = "hugo"
		xlVals(4, 4) = "hugo"
		tExcelSheet.Range("A1:Z6").Value = xlVals
	End Sub

	''' <summary>
	''' Turns a 1-based column number into letters. Above 26 the first letter comes from
	''' Int((val-1)/26) and the second from (val-1) Mod 26: 27 gives 1 and 0, so AA; 53 gives 2 and
	''' 0, so BA. Two letters reach up to 702, which is ZZ.
	''' </summary>
	Shared Function ExcelCnt(ByVal val As Long) As String
		If val > 26 Then
			Return Chr(64 + Int((val - 1) / 26)) & Chr(65 + ((val - 1) Mod 26))
		Else
			Return Chr(64 + val)
		End If
	End Function

	''' <summary>
	''' Distance in the XY plane only; Z is ignored.
	''' </summary>
	Function GetDist2d(ByVal P1 As Point3d, ByVal P2 As Point3d) As Double
		Return Math.Sqrt(((P2.X - P1.X) * (P2.X - P1.X)) + ((P2.Y - P1.Y) * (P2.Y - P1.Y)))
	End Function

	''' <summary>
	''' The row's handle is the displayed text of its column B cell. The zoom window spans twice the
	''' diagonal of the block's extents on each side of its insertion point: extents (0,0)-(3,4)
	''' give 5, so a block at (10,10) yields the window (0,0)-(20,20). Cancel stays False, so Excel
	''' still performs its own double-click action.
	''' </summary>
	Private Sub tExcelApp_SheetBeforeDoubleClick(Sh As Object, Target As Microsoft.Office.Interop.Excel.Range, ByRef Cancel As Boolean) Handles tExcelApp.SheetBeforeDoubleClick
		Dim docLock As Bricscad.ApplicationServices.DocumentLock = Nothing
		Dim ta As Teigha.DatabaseServices.Transaction = Nothing
		Try
			AcadDoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
			docLock = AcadDoc.LockDocument
			ta = AcadDoc.TransactionManager.StartTransaction
			Dim tExSheet As Microsoft.Office.Interop.Excel.Worksheet = CType(tExcelApp.ActiveWorkbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
			Dim BlkHandle As String = tExSheet.Range("B" & Target.Row).Text
			Dim pBlkRef As Teigha.DatabaseServices.BlockReference

			' A header row or a handle that matches no block reference makes this or the extents
			' call fail, and the Catch drops the error silently.
			pBlkRef = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(ta, AcadDoc.Database, BlkHandle, OpenMode.ForWrite), Teigha.DatabaseServices.BlockReference)

			Dim pAcadApp As BricscadApp.AcadApplication = CType(Bricscad.ApplicationServices.Application.AcadApplication, BricscadApp.AcadApplication)
			Dim minPoint(2) As Double
			Dim maxPoint(2) As Double
			Dim dis As Double = GetDist2d(pBlkRef.GeometricExtents.MinPoint, pBlkRef.GeometricExtents.MaxPoint)
			minPoint(0) = pBlkRef.Position.X - 2 * dis
			minPoint(1) = pBlkRef.Position.Y - 2 * dis
			maxPoint(0) = pBlkRef.Position.X + 2 * dis
			maxPoint(1) = pBlkRef.Position.Y + 2 * dis
			pAcadApp.ZoomWindow(minPoint, maxPoint)
			ta.Commit()
		Catch ex As Exception

		Finally
			If Not ta Is Nothing Then
				ta.Dispose()
				ta = Nothing
			End If
			If Not docLock Is Nothing Then
				docLock.Dispose()
				docLock = Nothing
			End If
		End Try
	End Sub

	Private Sub tExcelApp_SheetCalculate(Sh As Object) Handles tExcelApp.SheetCalculate

	End Sub

	''' <summary>
	''' Excel raises this on its own COM thread; the change is queued onto FakeThreadform's thread
	''' instead of touching the drawing here. BeginInvoke returns at once, so several edits can be
	''' queued and then run one after another.
	''' </summary>
	Private Sub tExcelApp_SheetChange(Sh As Object, Target As Microsoft.Office.Interop.Excel.Range) Handles tExcelApp.SheetChange
		If Not ExportRunning Then
			Dim SetAct As New Action(Of Microsoft.Office.Interop.Excel.Range)(AddressOf tExcelApp_SheetChangeSync)
			FakeThreadform.BeginInvoke(SetAct, Target)
		End If
	End Sub
	''' <summary>
	''' Turns changed cells into handle/tag/value triples: the handle from column B of the cell's
	''' row, the tag from row 1 of its column, so an edit in G5 pairs B5's handle with the tag in
	''' G1. A multi-cell change goes to SetValList as one batch, a single cell to SetVal2.
	''' </summary>
	Private Sub tExcelApp_SheetChangeSync(Target As Microsoft.Office.Interop.Excel.Range)
		Try
			If ExportRunning = False Then

				' # Tabelle auswählen
				ExportRunning = True

				Dim tSheet As Excel.Worksheet = CType(tExcelApp.ActiveWorkbook.ActiveSheet, Excel.Worksheet)

				' Value2 is an array only for a multi-cell range; a single cell yields a scalar.
				If TypeOf Target.Value2 Is System.Array Then

					'"Einzeleintrag zu Einzellade-Teil ändern; entweder eine Zelle oder eine größere Range"
					HandleList = New System.Collections.Specialized.StringCollection
					AttNames = New System.Collections.Specialized.StringCollection
					newvalues = New System.Collections.Specialized.StringCollection

					Dim areCnt As Integer = Target.Areas.Count
					For i = 1 To areCnt
						' Each area is walked row by row (ii) and column by column (iii); Value2
						' indexes start at 1, so row ii of an area is sheet row Row + ii - 1.
						Dim iUBound As Integer = UBound(CType(Target.Areas(i).Value2, System.Array), 1)
						For ii = 1 To iUBound
							Dim iiUBound As Integer = UBound(CType(Target.Areas(i).Value2, System.Array), 2)
							For iii = 1 To iiUBound

								Dim handle As String = tSheet.Range("B" & (Target.Areas(i).Row + ii - 1)).Value
								Dim AttNa As String = tSheet.Range(ExcelCnt(Target.Areas(i).Column + iii - 1) & 1).Value
								Dim newvalue As String = CType(Target.Areas(i).Value2(ii, iii), String)

								' Cleared cells arrive as Nothing and are sent as empty text,
								' which empties an existing attribute but never creates one.
								If newvalue Is Nothing Then newvalue = ""

								HandleList.Add(handle)
								AttNames.Add(AttNa)
								newvalues.Add(newvalue)
							Next
						Next
					Next

					' Lists every exported handle so SetValList can search for a template block
					' that carries a missing tag.
					allHandles = New System.Collections.Specialized.StringCollection

					Dim handleRange As Excel.Range = tSheet.Range("B2:B" & MaxRow)
					Dim cntR As Integer = handleRange.Rows.Count
					' A one-cell range returns a scalar from Value instead of a 2-D array.
					If cntR = 1 Then
						allHandles.Add(CType(handleRange.Value, String))
					Else
						For i As Integer = 1 To cntR
							Dim hand(,) As Object = handleRange.Value
							allHandles.Add(CType(hand(i, 1), String))
						Next
					End If

					' Invoke runs synchronously on this thread, so ExportRunning stays True until
					' the whole batch is written.
					pSetValList.Invoke(HandleList, AttNames, newvalues, allHandles)

				Else

					' # Einzelsetzung einer Zelle
					System.IO.File.AppendAllText(DebugFile, "Einzelne Zellen (" & Target.Count & ") wurden verändert: " & Target.Column & "/" & Target.Row)
					Dim areCnt As Integer = Target.Areas.Count
					For i = 1 To areCnt
						Dim handle As String = tSheet.Range("B" & Target.Areas(i).Row).Value
						Dim AttN As String = tSheet.Range(ExcelCnt(Target.Areas(i).Column) & 1).Value
						Dim newvalue As String = CType(Target.Value, String)
						' A column with an empty header has no tag, so edits there are skipped.
						If Not AttN Is Nothing Then
							If newvalue Is Nothing Then newvalue = ""

							allHandles = New System.Collections.Specialized.StringCollection

							Dim handleRange As Excel.Range = tSheet.Range("B2:B" & MaxRow)
							If handleRange.Rows.Count = 1 Then
								allHandles.Add(CType(handleRange.Value, String))
							Else
								Dim cntR As Integer = handleRange.Rows.Count
								For ia As Integer = 1 To cntR
									Dim hand(,) As Object = handleRange.Value
									allHandles.Add(CType(hand(ia, 1), String))
								Next
							End If

							pSetVal.Invoke(handle, AttN, newvalue, allHandles)
						End If
					Next

				End If

				' Cleared here and in the Catch, so a failure does not leave later edits blocked.
				ExportRunning = False
			End If
		Catch ex As Exception
			System.IO.File.AppendAllText(DebugFile, ex.ToString)
			ExportRunning = False
		Finally
		End Try
	End Sub


	Dim pExcelChanged As Boolean = False
	Public Delegate Sub SetValDelegate(Handle As String, AttName As String, NewValue As String, allhandles As System.Collections.Specialized.StringCollection)
	''' <summary>
	''' These delegates let the change handler call the write-back methods through Invoke, which
	''' runs them synchronously on the caller's thread.
	''' </summary>
	Public pSetVal As New SetValDelegate(AddressOf SetVal2)
	Public Delegate Sub SetValListDelegate(Handle As System.Collections.Specialized.StringCollection, AttName As System.Collections.Specialized.StringCollection, NewValue As System.Collections.Specialized.StringCollection, AllHandles As System.Collections.Specialized.StringCollection)
	Public pSetValList As New SetValListDelegate(AddressOf SetValList)
	''' <summary>
	''' Appends one triple to the field lists and then writes the whole lists through SetValList.
	''' Earlier entries stay until SheetChangeSync replaces the lists for a multi-cell change, so
	''' each call writes every triple collected since then again. A handle of Nothing or the header
	''' text Handle is skipped.
	''' </summary>
	Public Sub SetVal2(ByVal Handle As String, AttName As String, NewValue As String, ByVal allhandles As System.Collections.Specialized.StringCollection)
		' Counts accepted calls across invocations, used only in the trace line.
		Static callCount As Integer
		Try
			If (Not Handle Is Nothing) Then
				If Handle.ToLower <> "handle" Then
					If HandleList Is Nothing Then
						Dim HandleList As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
						Dim AttNames As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
						Dim newvalues As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
					End If
					HandleList.Add(Handle)
					AttNames.Add(AttName)
					newvalues.Add(NewValue)
					callCount += 1
					Debug.Print(callCount & "---" & Handle & "---" & AttName & "---" & NewValue)
					pExcelChanged = True
					SetValList(HandleList, AttNames, newvalues, allhandles)
				End If
			End If

		Catch ex As Exception
			Debug.Print("Fehler in 'SetVal': " & ex.Message)
		Finally

		End Try
	End Sub
	''' <summary>
	''' Writes the triples found at equal indexes of the three lists into the drawing, in one
	''' transaction under a document lock. Entries without a handle, with the header text Handle or
	''' with an empty tag are skipped; NewValues entries must not be Nothing, as ToUpper is called
	''' on them. The text %%DELETE%%, in any case, removes the attribute instead of setting it.
	''' </summary>
	Public Sub SetValList(HandleList As System.Collections.Specialized.StringCollection, AttNames As System.Collections.Specialized.StringCollection, NewValues As System.Collections.Specialized.StringCollection, AllHandles As System.Collections.Specialized.StringCollection)
		Dim docLock As Bricscad.ApplicationServices.DocumentLock = Nothing
		Dim ta As Teigha.DatabaseServices.Transaction = Nothing

		Try
			' AcadDoc is set by the export or a double-click; while it is Nothing the whole call
			' fails into the Catch and nothing is written.
			docLock = AcadDoc.LockDocument
			ta = AcadDoc.TransactionManager.StartTransaction
			For i As Integer = 0 To HandleList.Count - 1
				Dim handl As String = HandleList(i)
				Dim newva As String = NewValues(i)
				Dim attNa As String = AttNames(i)
				If (Not handl Is Nothing) Then
					If handl.ToLower <> "handle" Then
						If attNa <> String.Empty Then
							Dim pEnt As Teigha.DatabaseServices.BlockReference = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(ta, AcadDoc.Database, handl, OpenMode.ForWrite), Teigha.DatabaseServices.BlockReference)
							If Not pEnt Is Nothing Then
								' Deleting erases the attribute on this block and every definition
								' with that tag (compared case-insensitively) in its block
								' definition, so later inserts of that block no longer get it;
								' existing references on other blocks keep theirs.
								If newva.ToUpper = "%%DELETE%%" Then
									Dim att As Teigha.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(ta, pEnt.ObjectId, attNa, OpenMode.ForWrite)
									If Not att Is Nothing Then att.Erase()
									Dim pBTR As Teigha.DatabaseServices.BlockTableRecord = CType(ta.GetObject(pEnt.BlockTableRecord, OpenMode.ForWrite), BlockTableRecord)

									For Each objID In pBTR
										Dim pEntity As Teigha.DatabaseServices.Entity = CType(ta.GetObject(objID, OpenMode.ForWrite), Entity)
										If TypeOf pEntity Is AttributeDefinition Then
											Dim pAtt As Teigha.DatabaseServices.AttributeDefinition = CType(pEntity, AttributeDefinition)
											If pAtt.Tag.ToLower = attNa.ToLower Then
												pAtt.Erase()
											End If
										End If
									Next

								Else
									Dim att As Teigha.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(ta, pEnt.ObjectId, attNa, OpenMode.ForWrite)
									' A missing attribute is only created for a non-empty value.
									' The first block in the sheet's handle list that carries this
									' tag serves as template for layer, height, style and
									' placement; without one, the value is left out.
									If att Is Nothing Then
										If newva <> String.Empty Then
											If newva.ToUpper <> "%%DELETE%%" Then
												Dim tempblk As Teigha.DatabaseServices.BlockReference = Nothing
												For Each handle As String In AllHandles
													Dim tbl As Teigha.DatabaseServices.BlockReference = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(ta, AcadDoc.Database, handle, OpenMode.ForWrite), Teigha.DatabaseServices.BlockReference)
													Dim tAtt As Teigha.DatabaseServices.AttributeReference
													tAtt = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(ta, tbl.AttributeCollection, attNa, OpenMode.ForRead)

													If Not tAtt Is Nothing Then
														tempblk = tbl
														Exit For
													End If
												Next
												If Not tempblk Is Nothing Then att = AddAtt2Block(pEnt, tempblk, ta, attNa)
											End If
										End If
									End If
									' An existing attribute is overwritten even with empty text.
									If Not att Is Nothing Then
										att.TextString = newva
										pExcelChanged = True
									End If
								End If
							End If
							' DoEvents between entries keeps the host's user interface responsive
							' during long batches.
							Windows.Forms.Application.DoEvents()
						End If
					End If
				End If

			Next
			Debug.Print("Threadid: " & System.Threading.Thread.CurrentThread.ManagedThreadId & "-----" & threadID)
			' Commit follows only when every entry succeeded; on an exception the transaction is
			' disposed uncommitted, which discards all writes of this batch.
			ta.Commit()
		Catch ex As Exception
			If Not ta Is Nothing Then
				ta.Dispose()
				ta = Nothing
			End If
			Debug.Print("Fehler in 'SetVal': " & ex.Message)
		Finally
			If Not ta Is Nothing Then ta.Dispose()
			If Not docLock Is Nothing Then
				docLock.Dispose()
				docLock = Nothing
			End If
		End Try
	End Sub

	''' <summary>
	''' Adds the tag's definition to the block's definition if no definition with that tag (compared
	''' case-insensitively) exists yet. It then appends a new attribute reference with empty text,
	''' which the caller fills. Where TemplateBlk's definition lacks the tag, nothing is added and
	''' Nothing is returned.
	''' </summary>
	Private Function AddAtt2Block(blk As Teigha.DatabaseServices.BlockReference, TemplateBlk As Teigha.DatabaseServices.BlockReference, ta As Teigha.DatabaseServices.Transaction, pattTag As String) As Teigha.DatabaseServices.AttributeReference
		Dim bBlockHasAttribute As Boolean = False
		' # BlockTableRecords lesen und prüfen ob Attributdefinition bereits existiert
		Dim pBTR As Teigha.DatabaseServices.BlockTableRecord = CType(ta.GetObject(blk.BlockTableRecord, OpenMode.ForWrite), BlockTableRecord)
		For Each objID As ObjectId In pBTR
			Dim pEntity As Teigha.DatabaseServices.Entity = CType(ta.GetObject(objID, OpenMode.ForWrite), Entity)
			If TypeOf pEntity Is AttributeDefinition Then
				Dim attdef As Teigha.DatabaseServices.AttributeDefinition = CType(pEntity, AttributeDefinition)
				If attdef.Tag.ToLower = pattTag.ToLower Then
					bBlockHasAttribute = True
				End If
			End If
		Next
		' # AttributeReference des Attributes der Vorlage holen wegen Defaultwerten und Transformationsmatrix
		Dim tempBTR As Teigha.DatabaseServices.BlockTableRecord = CType(ta.GetObject(TemplateBlk.BlockTableRecord, OpenMode.ForWrite), BlockTableRecord)
		Dim pAttDefTemplate As Teigha.DatabaseServices.AttributeDefinition = Nothing
		For Each objID As ObjectId In tempBTR
			Dim pEntity As Teigha.DatabaseServices.Entity = CType(ta.GetObject(objID, OpenMode.ForWrite), Entity)
			If TypeOf pEntity Is AttributeDefinition Then
				Dim attdef As Teigha.DatabaseServices.AttributeDefinition = CType(pEntity, AttributeDefinition)
				If attdef.Tag.ToLower = pattTag.ToLower Then
					pAttDefTemplate = attdef
					Exit For
				End If
			End If
		Next

		' # Template-Attributdefinition eintragen, falls noch nicht vorhanden
		If (Not pAttDefTemplate Is Nothing) Then
			If Not bBlockHasAttribute Then
				Dim att As Teigha.DatabaseServices.AttributeDefinition = New AttributeDefinition()
				att.Tag = pattTag
				att.Layer = pAttDefTemplate.Layer
				att.Position = pAttDefTemplate.Position
				att.Height = pAttDefTemplate.Height
				att.TextStyleId = pAttDefTemplate.TextStyleId
				att.WidthFactor = pAttDefTemplate.WidthFactor
				pBTR.AppendEntity(att)
				ta.AddNewlyCreatedDBObject(att, True)
			End If

		End If
		If pAttDefTemplate Is Nothing Then Return Nothing

		' # Attribut einfügen
		Dim pAttRef As Teigha.DatabaseServices.AttributeReference = New AttributeReference()
		pAttRef.Layer = pAttDefTemplate.Layer
		pAttRef.Height = pAttDefTemplate.Height
		pAttRef.WidthFactor = pAttDefTemplate.WidthFactor
		pAttRef.TextStyleId = pAttDefTemplate.TextStyleId
		pAttRef.TextString = ""

		' Placement comes from the template's definition mapped through blk's transform, even when
		' blk's own definition already held the tag; the rotation is then set to the block's.
		pAttRef.SetAttributeFromBlock(pAttDefTemplate, blk.BlockTransform)
		pAttRef.Rotation = blk.Rotation

		blk.AttributeCollection.AppendAttribute(pAttRef)

		' The reference is registered with the transaction after being appended and becomes
		' permanent only when the caller commits.
		ta.AddNewlyCreatedDBObject(pAttRef, True)

		Return pAttRef
	End Function

#End Region

End Class
