Imports Teigha.DatabaseServices

Namespace Global.TORTERIO.TORTERIOAcadConn

	Public Module TORTERIOAcConn
		''' <summary>
		''' Connects cMain.AcadAppCOM to the host's COM application object.
		''' </summary>
		Public Sub AcConnect()
			DorveTro.cMain.AcadAppCOM = CType(Bricscad.ApplicationServices.Application.AcadApplication, BricscadApp.AcadApplication)
		End Sub
	End Module

	Public Module TORTERIOAcTools
		''' <summary>
		''' Opens every selected object in the given mode.
		''' </summary>
		Public Function SelectionSet_to_DBObjectCollection(ss As Bricscad.EditorInput.SelectionSet, ta As Transaction, mode As OpenMode) As DBObjectCollection
			Dim objs As New DBObjectCollection
			For Each id As ObjectId In ss.GetObjectIds()
				objs.Add(ta.GetObject(id, mode))
			Next
			Return objs
		End Function

		''' <summary>
		''' Opens the object whose handle the hex text gives; Nothing where the text is no handle or no
		''' object has it.
		''' </summary>
		Public Function getObjectByHandle(ta As Transaction, db As Database, handle As String, mode As OpenMode) As DBObject
			Try
				Return ta.GetObject(db.GetObjectId(False, New Handle(Convert.ToInt64(handle, 16)), 0), mode)
			Catch ex As Exception
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' The attribute of the block reference whose tag matches, in any letter case, opened in the
		''' given mode; else Nothing.
		''' </summary>
		Public Function BlockRefGetAttRef(ta As Transaction, blockRefId As ObjectId, tag As String, mode As OpenMode) As AttributeReference
			Return BlockRefGetAttRef(ta, CType(ta.GetObject(blockRefId, OpenMode.ForRead), BlockReference).AttributeCollection, tag, mode)
		End Function

		Public Function BlockRefGetAttRef(ta As Transaction, attColl As AttributeCollection, tag As String, mode As OpenMode) As AttributeReference
			For Each id As ObjectId In attColl
				If CType(ta.GetObject(id, OpenMode.ForRead), AttributeReference).Tag.ToLower = tag.ToLower Then
					Return CType(ta.GetObject(id, mode), AttributeReference)
				End If
			Next
			Return Nothing
		End Function
	End Module

End Namespace
