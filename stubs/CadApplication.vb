' Stand-in for the CAD program itself (Bricscad.ApplicationServices, Bricscad.EditorInput, BricscadApp):
' the open drawing, its pick-first set and selection, the COM application's zoom, and the host's
' NETLOAD and command line that load the plug-in and run its commands.
Imports System.Reflection
Imports Teigha.DatabaseServices
Imports Teigha.Runtime

Namespace Bricscad.ApplicationServices
    Public Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        Public Shared ReadOnly Property AcadApplication As Object = New BricscadApp.AcadApplication
    End Class

    Public Class DocumentCollection
        ''' <summary>The open drawing; the host sets it.</summary>
        Public Property MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As EditorInput.Editor
        ''' <summary>One instance of each command class per drawing, as the host keeps them.</summary>
        Friend ReadOnly CommandObjects As New Dictionary(Of Type, Object)

        Public Sub New(name As String, database As Database)
            Me.Name = name
            Me.Database = database
            Editor = New EditorInput.Editor(database)
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The host's NETLOAD and command line.</summary>
    Public Module CommandLine
        Private plugin As System.Reflection.Assembly

        ''' <summary>Loads the plug-in: each IExtensionApplication is made and initialized.</summary>
        Public Sub NetLoad(assembly As System.Reflection.Assembly)
            plugin = assembly
            For Each t In assembly.GetTypes().Where(Function(x) GetType(IExtensionApplication).IsAssignableFrom(x))
                CType(Activator.CreateInstance(t), IExtensionApplication).Initialize()
            Next
        End Sub

        ''' <summary>Runs the method whose CommandMethod names the command, in the active drawing.</summary>
        Public Sub Command(name As String)
            Dim doc = Application.DocumentManager.MdiActiveDocument
            For Each t In plugin.GetTypes()
                For Each m In t.GetMethods()
                    Dim cmd = m.GetCustomAttribute(Of CommandMethodAttribute)()
                    If cmd IsNot Nothing AndAlso cmd.GlobalName.ToUpper() = name.ToUpper() Then
                        If Not m.IsStatic AndAlso Not doc.CommandObjects.ContainsKey(t) Then doc.CommandObjects(t) = Activator.CreateInstance(t)
                        m.Invoke(If(m.IsStatic, Nothing, doc.CommandObjects(t)), Nothing)
                        Return
                    End If
                Next
            Next
            Throw New ArgumentException("Unknown command " & name)
        End Sub
    End Module
End Namespace

Namespace Bricscad.EditorInput
    Public Class Editor
        Private ReadOnly db As Database
        Private implied As ObjectId() = {}

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Public Sub SetImpliedSelection(selectedObjects As ObjectId())
            implied = selectedObjects
        End Sub

        ''' <summary>The pick-first set.</summary>
        Public Function SelectImplied() As PromptSelectionResult
            Return New PromptSelectionResult(implied)
        End Function

        ''' <summary>As if the user picked every entity in model space.</summary>
        Public Function GetSelection() As PromptSelectionResult
            Return New PromptSelectionResult(CType(db.CurrentSpaceId.Obj, BlockTableRecord).ToArray())
        End Function
    End Class

    Public Class PromptSelectionResult
        ''' <summary>Nothing when nothing was picked.</summary>
        Public ReadOnly Property Value As SelectionSet

        Friend Sub New(ids As ObjectId())
            If ids.Length > 0 Then Value = New SelectionSet(ids)
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As ObjectId()

        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return ids.Length
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return ids
        End Function
    End Class
End Namespace

Namespace BricscadApp
    ''' <summary>The COM application: ZoomWindow keeps the window it was given.</summary>
    Public Class AcadApplication
        Public Property ZoomLowerLeft As Double()
        Public Property ZoomUpperRight As Double()

        Public Sub ZoomWindow(LowerLeft As Object, UpperRight As Object)
            ZoomLowerLeft = CType(LowerLeft, Double())
            ZoomUpperRight = CType(UpperRight, Double())
        End Sub
    End Class
End Namespace
