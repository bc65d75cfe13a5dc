Option Strict On
Option Explicit On
Option Infer Off

Imports Windows.Foundation
Imports Windows.Foundation.Collections
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls
Imports Windows.UI.Xaml.Controls.Primitives
Imports Windows.UI.Xaml.Data
Imports Windows.UI.Xaml.Input
Imports Windows.UI.Xaml.Media
Imports Windows.UI.Xaml.Navigation

Public NotInheritable Class rowOrderEntry
    Inherits UserControl

    Private c_entry As OrderData.Entry

    ''' <summary>
    ''' Creates new instance of the UserControl
    ''' </summary>
    Public Sub New()

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Initializes the user control with data.
    ''' </summary>
    ''' <param name="en">Entry being presented.</param>
    Public Sub SetEntry(ByVal en As OrderData.Entry)

        ' The entry is stored first because LoadInfo reads it from c_entry.
        c_entry = en
        LoadInfo()

    End Sub

    ''' <summary>
    ''' Entry being displayed.
    ''' </summary>
    Public ReadOnly Property Entry As OrderData.Entry
        Get
            Return c_entry
        End Get
    End Property

    ''' <summary>
    ''' Sets font size to all TextBlocks
    ''' </summary>
    Public Sub SetFont(ByVal size As Single)

        ' All five labels share one size, so rows with different sizes still line up column by
        ' column.
        lblIndex.FontSize = size
        lblName.FontSize = size
        lblCount.FontSize = size
        lblPrice.FontSize = size
        lblSum.FontSize = size

    End Sub

    Private Sub LoadInfo()

        With c_entry
            ' Index 3 shows as "3.".
            lblIndex.Text = .Index & "."
            lblName.Text = .Name
            ' "0.00" always shows two decimals in the current culture, so 2.5 shows as "2.50".
            lblCount.Text = .Count.ToString("0.00")
            lblPrice.Text = .Price.ToString("0.00")
            ' The line total is computed before formatting and then rounded once, so price 1.25
            ' and count 3 give "3.75".
            lblSum.Text = (.Price * .Count).ToString("0.00")
        End With

    End Sub

End Class
