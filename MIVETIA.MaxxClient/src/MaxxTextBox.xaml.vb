' Filters typed text according to the DataType property. Each mode maps to a regex that matches
' forbidden characters, and any match marks the input handled so it never reaches the text. The
' None mode has no case, so all input passes.
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Input

Public Class MaxxTextBox
    Inherits C1.WPF.C1TextBoxBase


    ''' <summary>
    ''' Matches the double quote, #, %, *, :, &lt;, &gt;, ?, backslash, slash and pipe. The three
    ''' classes below are negated, so they match any character outside their allowed set.
    ''' </summary>
    Public Const DateinamenRegEx As String = "[" & Chr(34) & "#%*:<>?\\/|]"
    Public Const BuchstabenRegEx As String = "[^a-zA-ZÖÄÜüöäß]"
    Public Const IntegerRegEx As String = "[^0-9]"
    Public Const BuchstabenZiffernRegEx As String = "[^a-zA-Z0-9ÖÄÜüöäß]"

#Region "DataType"
    Public Enum MIVETIADataType
        None
        [Integer]
        BuchstabenUndZiffern
        NurBuchstaben
        Dateiname
    End Enum

    Public Shared ReadOnly DataTypeProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(DataType),
        GetType(MIVETIADataType),
        GetType(MaxxTextBox), New PropertyMetadata(Nothing))

    Public Property DataType As MIVETIADataType
        Get
            Return GetValue(DataTypeProperty)
        End Get
        Set(ByVal value As MIVETIADataType)
            SetValue(DataTypeProperty, value)
        End Set
    End Property

    Private Sub TextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles Me.PreviewTextInput
        Dim objTextBox As MaxxTextBox = CType(sender, MaxxTextBox)
        ' Reads DataType from the sender, which is this same text box.
        Select Case CType(CType(sender, DependencyObject).GetValue(DataTypeProperty), MIVETIADataType)
            Case MIVETIADataType.Integer
                e.Handled = GetRegexResult(e.Text, IntegerRegEx)
            Case MIVETIADataType.Dateiname
                e.Handled = GetRegexResult(e.Text, DateinamenRegEx)
            Case MIVETIADataType.NurBuchstaben
                e.Handled = GetRegexResult(e.Text, BuchstabenRegEx)
            Case MIVETIADataType.BuchstabenUndZiffern
                e.Handled = GetRegexResult(e.Text, BuchstabenZiffernRegEx)
        End Select
    End Sub

    ''' <summary>
    ''' Returns True when Text contains at least one match. In Integer mode, input "5a" returns True
    ''' because "a" matches [^0-9], so the whole input is rejected. Empty text returns False.
    ''' </summary>
    Public Shared Function GetRegexResult(Text As String, RegEx As String) As Boolean
        Dim objRegex As New Regex(RegEx, RegexOptions.IgnoreCase)
        Return objRegex.IsMatch(Text)
    End Function
#End Region

End Class
