' A text box that carries extra designer-editable string settings (a format, a field, a tag, and
' the names of the next and previous controls) plus a display-only flag, for other code to read.
' The class only stores these values; nothing here applies them to the text box's behaviour.
Imports System.ComponentModel

Public Class VELVATIXTextBox
    Inherits System.Windows.Forms.TextBox

    Public Event VELVATIXTextBox_Clicked As EventHandler

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    <Browsable(True),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
    EditorBrowsable(EditorBrowsableState.Always), DefaultValue(True)>
    Public Overrides Property AutoSize As Boolean
        Get
            ' Both accessors pass straight through to the base property; the override only adds
            ' the designer attributes above.
            Return MyBase.AutoSize
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AutoSize = Value
        End Set
    End Property

    ''' <summary>
    ''' All five start as Nothing until set, so code that reads them must allow for a missing value.
    ''' </summary>
    Private dataFormat, dataTag, nextControl, previousControl, dataField As String
    Private canEdit As Boolean = True

    Public Property _DisplayOnly As Boolean
        Get
            Return _boolOverallStatus
        End Get
        Set(ByVal value As Boolean)
            ' Writing only when the value differs gives the same result as an unconditional write.
            ' The flag starts True, so the box counts as display-only until it is set to False.
            If value = _boolOverallStatus Then
            Else
                _boolOverallStatus = value
            End If
        End Set
    End Property
    <Browsable(True),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
EditorBrowsable(EditorBrowsableState.Always),
    DefaultValue(True)>
    Public Property _DataFormat As String
        Get
            Return dataFormat
        End Get
        Set(value As String)
            dataFormat = value
        End Set
    End Property
    <Browsable(True),
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
   EditorBrowsable(EditorBrowsableState.Always),
   DefaultValue(True)>
    Public Property _DataField As String
        Get
            Return dataField
        End Get
        Set(value As String)
            dataField = value
        End Set
    End Property

    <Browsable(True),
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
   EditorBrowsable(EditorBrowsableState.Always),
   DefaultValue(True)>
    Public Property _DataTag As String
        Get
            Return dataTag
        End Get
        Set(value As String)
            dataTag = value
        End Set
    End Property
    <Browsable(True),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
EditorBrowsable(EditorBrowsableState.Always), DefaultValue(True)>
    Public Property _NextControl As String
        Get
            Return nextControl
        End Get
        Set(value As String)
            nextControl = value
        End Set
    End Property
    <Browsable(True),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
EditorBrowsable(EditorBrowsableState.Always), DefaultValue(True)>
    Public Property _PreviousControl As String
        Get
            Return previousControl
        End Get
        Set(value As String)
            previousControl = value
        End Set
    End Property
    ''' <summary>
    ''' This is the backing field for _DisplayOnly. It is declared after the property that uses it,
    ''' which VB allows.
    ''' </summary>
    Private _boolOverallStatus As Boolean = True
End Class
