' Stand-in for AutoCAD 2006, a CAD system that can't be had here: not AutoCAD, only the automation
' members that Form1 calls. It draws nothing; it reads each drawing it is asked to open and says so.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("AutoCAD.Application.16")>
Public Class AcadApplication
    Friend Shared Running As AcadApplication
    Public ReadOnly Property Documents As New AcadDocuments

    Public Sub New()
        Running = Me
        Console.WriteLine("AutoCAD started")
    End Sub

    Public WriteOnly Property Visible As Boolean
        Set(value As Boolean)
            Console.WriteLine("AutoCAD visible: " & value)
        End Set
    End Property
End Class

Public Class AcadDocuments
    Public Sub Open(Name As String)
        Dim fullName = Path.GetFullPath(Name)
        Console.WriteLine("opened " & fullName & " (" & File.ReadAllBytes(fullName).Length & " bytes)")
    End Sub
End Class

' Stand-in for Interaction.GetObject, which under Mono has no running object table to ask:
' it gives back the AutoCAD made in this process, else raises error 429 as the real one does.
Public Module AutoCADObjects
    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        If AcadApplication.Running Is Nothing Then Err.Raise(429)
        Return AcadApplication.Running
    End Function
End Module
