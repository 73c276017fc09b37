Imports Objects
Imports Objects.SubSonic.Sql
Imports Objects.SubSonic.Query
Imports Microsoft.VisualBasic
Imports System.Text.Json

Partial Public Class _contract
End Class
