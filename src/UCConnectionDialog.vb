''' <summary>
''' Edits one database connection string (UCUserGalveToConf shows one per database).
''' </summary>
Public Class UCConnectionDialog
    Inherits UserControl

    ''' <summary>
    ''' Built in code rather than XAML; the caption property reads and writes this label's Content.
    ''' </summary>
    Private ReadOnly lblCaption As New Label
    Private ReadOnly txtConnectionString As New TextBox With {.Margin = New Thickness(5)}

    ''' <summary>
    ''' Stacks the caption label above the text box as the whole content, so both parts exist before
    ''' either property is first set.
    ''' </summary>
    Public Sub New()
        Dim panel As New StackPanel
        panel.Children.Add(lblCaption)
        panel.Children.Add(txtConnectionString)
        Me.Content = panel
    End Sub

    Public Property caption As String
        Get
            Return CStr(lblCaption.Content)
        End Get
        Set(value As String)
            lblCaption.Content = value
        End Set
    End Property

    Public Property connectionString As String
        Get
            Return txtConnectionString.Text
        End Get
        Set(value As String)
            txtConnectionString.Text = value
        End Set
    End Property

End Class
