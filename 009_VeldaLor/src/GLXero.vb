' Declares the designer-managed part of a user control: disposal of its component container, a
' grid text column, credit and debit totals, and an event; Option Compare Text makes string
' comparisons here case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Net.Mail

Imports Microsoft.Win32
Imports System.Net.Http
Imports System.Net.Http.Headers


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class GLXero
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only when disposing is True, meaning a Dispose call rather
            ' than finalization.
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            ' Being in Finally, the base disposal still runs if releasing the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TrnCount As DataGridViewTextBoxColumn
#End Region

    Private TotalCredit As Double
    Private TotalDebit As Double
    Public Event GLEvents As GLEventsEventHandler

End Class
