Imports System.Web.UI.WebControls
Partial Public Class TimeBoxes
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Gets or sets an underlying .Net DateTime variable.
    ''' </summary>
    ''' <value>A .Net DateTime variable which is represents the form value of the time you get, and 
    ''' can be set to reflect a particular time.</value>
    ''' <returns>A .Net DateTime variable representing the time on the form.</returns>
    ''' <remarks>
    ''' This property is set by passing it a .net DateTime variable. The DateTime variable will be split into two 
    ''' components; time(H:mm) and time(tt).
    ''' These components will then be used to set the form controls
    ''' 
    ''' To return the variable to the method invoking it all the process is done in reverse and returned as part of 
    ''' a .Net DateTime variable. Because this is a DateTime variable any date component will default to the current date.
    ''' </remarks>
    Public Property Time() As DateTime
        Get
            ' Built fresh from the control text on each read, so it returns the posted values,
            ' not the last value set.
            Return BuildTime()
        End Get
        Set(ByVal Value As DateTime)
            SetFormTime(Value)
        End Set
    End Property

    Private _Enabled As Boolean
    ''' <summary>
    ''' Gets or sets the enabled state of the TimeBoxes (controls)
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' Calls the Enable function
    ''' </remarks>
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal Value As Boolean)
            Call Enable(Value)
            _Enabled = Value
        End Set
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Get the time from the internal form controls
    ''' </summary>
    ''' <returns>A .Net DateTime object representing the time from the control.</returns>
    ''' <remarks>
    ''' Reads the properties of the internal form controls and constructs a 
    ''' meaningful time. 
    ''' </remarks>
    Private Function BuildTime() As DateTime

        ' Example: "9", "30" and "PM" give "1/1/1900 9:30 PM", which is 21:30 on 1 January
        ' 1900. Text that does not parse as a time makes CType throw InvalidCastException.
        Return CType("1/1/1900 " & _
                            txtHH.Text & ":" + _
                            txtMM.Text + " " + _
                            dropAP.SelectedValue, DateTime)

    End Function

    ''' <summary>
    ''' Same text as BuildTime but without the date or any parsing, so bad input comes back as
    ''' typed.
    ''' </summary>
    Public Function GetTimeString() As String
        Return txtHH.Text & ":" + _
               txtMM.Text + " " + _
               dropAP.SelectedValue
    End Function

    ''' <summary>
    ''' Set the time from the underlying .Net DateTime object
    ''' </summary>
    ''' <param name="SetTime">The .Net DateTime object from which to derive 
    ''' the display time</param>
    ''' <remarks>
    ''' Sets the AM/PM drop down to index 1 for "PM" and 0 otherwise.
    ''' </remarks>
    Public Sub SetFormTime(ByVal SetTime As DateTime)
        ' "hh" is the 12-hour clock: 21:05 gives "09" and "05", and midnight gives "12" with
        ' AM.
        txtHH.Text = SetTime.ToString("hh")
        txtMM.Text = SetTime.ToString("mm")
        ' "tt" uses the current culture's designator. Where that is not "PM", every time
        ' selects index 0.
        If Format(SetTime, "tt") = "PM" Then
            ' Assumes the list holds AM at index 0 and PM at index 1.
            dropAP.SelectedIndex = 1
        Else
            dropAP.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables the text boxes and drop down
    ''' </summary>
    ''' <param name="State">Boolean</param>
    Private Sub Enable(ByVal State As Boolean)
        txtHH.Enabled = State
        txtMM.Enabled = State
        dropAP.Enabled = State
    End Sub

    ''' <summary>
    ''' Set the AM/PM drop down to the Specified value
    ''' </summary>
    ''' <param name="AP">String</param>
    ''' <remarks>
    ''' Only works for AM/PM. Will set the drop down to "AM" or "PM" of 
    ''' the above is true.
    ''' </remarks>
    Public Sub SetAP(ByVal AP As String)
        If AP = "PM" Then
            ' The value must exist among the list items, or setting SelectedValue throws.
            dropAP.selectedvalue = "PM"
        Else
            dropAP.selectedvalue = "AM"
        End If

    End Sub
End Class
