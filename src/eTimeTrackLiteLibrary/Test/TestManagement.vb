' Declares an empty TestManagement class in the Test namespace, with no members.
Imports eTimeTrackLiteLibrary.Manage
Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data



Namespace Global.eTimeTrackLiteLibrary.Test
Public Class TestManagement
End Class
End Namespace
