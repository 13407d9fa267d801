' Settings of the stand-ins (SQL port, data folder, company database, DI schema folder), read from standin.settings.
Imports System.IO

Namespace StandIn

    Public Class Settings
        Public Shared SqlPort As Integer = 14330
        Public Shared DataFolder As String = "data"
        Public Shared CompanyDB As String = "SBO_COMPANY"
        Public Shared SchemaFolder As String = "xsd"

        Shared Sub New()
            Dim lsFile = Path.Combine(AppContext.BaseDirectory, "standin.settings")
            If Not File.Exists(lsFile) Then Return
            For Each lsLine In File.ReadAllLines(lsFile)
                Dim loPair = lsLine.Split("="c, 2)
                If loPair.Length < 2 Then Continue For
                Select Case loPair(0).Trim()
                    Case "SqlPort" : SqlPort = CInt(loPair(1))
                    Case "DataFolder" : DataFolder = loPair(1).Trim()
                    Case "CompanyDB" : CompanyDB = loPair(1).Trim()
                    Case "SchemaFolder" : SchemaFolder = loPair(1).Trim()
                End Select
            Next
        End Sub

        Public Shared Function ConnectionString(lsDatabase As String) As String
            Return String.Format("server=127.0.0.1,{0}; database={1}; uid=sa; pwd=standin;", SqlPort, lsDatabase)
        End Function
    End Class

End Namespace
