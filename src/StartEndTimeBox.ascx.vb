Partial Class StartEndTimeBox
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
    ''' Gets or sets the start time
    ''' </summary>
    ''' <value>A .Net DateTime variable which is represents the form value of the time you get, and 
    ''' can be set to reflect a particular time.</value>
    ''' <returns>A .Net DateTime variable representing the start time.</returns>
    ''' <remarks>
    ''' This property is set by passing it a .net DateTime variable. The DateTime variable will be split into two 
    ''' components; time(H:mm) and time(tt).
    ''' These components will then be used to set the form controls
    ''' 
    ''' To return the variable to the method invoking it all the process is done in reverse and returned as part of 
    ''' a .Net DateTime variable. Because this is a DateTime variable any date component will default to the current date.
    ''' </remarks>
    Public Property StartTime() As DateTime
        Get
            ' Read straight from the child control on each call, so it reflects posted form
            ' values. The date part is 1/1/1900, as set by TimeBoxes.BuildTime.
            Return tBoxStartTime.Time
        End Get
        Set(ByVal Value As DateTime)
            ' Only the time survives. The child keeps a 12-hour hour, minutes and AM/PM, and the
            ' date is discarded.
            tBoxStartTime.Time = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the end time
    ''' </summary>
    ''' <value>A .Net DateTime variable which is represents the form value of the time you get, and 
    ''' can be set to reflect a particular time.</value>
    ''' <returns>A .Net DateTime variable representing the end time.</returns>
    ''' <remarks>
    ''' This property is set by passing it a .net DateTime variable. The DateTime variable will be split into two 
    ''' components; time(H:mm) and time(tt).
    ''' These components will then be used to set the form controls
    ''' 
    ''' To return the variable to the method invoking it all the process is done in reverse and returned as part of 
    ''' a .Net DateTime variable. Because this is a DateTime variable any date component will default to the current date.
    ''' </remarks>
    Public Property EndTime() As DateTime
        Get
            Return tBoxEndTime.Time
        End Get
        Set(ByVal Value As DateTime)
            tBoxEndTime.Time = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept for this request only, not in ViewState. On a postback it reads False until set again,
    ''' whatever state the child controls hold.
    ''' </summary>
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
            ' The child controls carry the real enabled state; this field only records the last
            ' value set.
            Call Enable(Value)
            _Enabled = Value
        End Set
    End Property

#Region "Other Control Properties"

#Region "Location of Labels in control"
    ''' <summary>
    ''' Numbering starts at 1, so an unset field (0) matches neither member, and LocateLabels treats
    ''' it as Inline.
    ''' </summary>
    Public Enum LabelLocation
        Above = 1
        Inline = 2
    End Enum

    ''' <summary>
    ''' Not saved in ViewState. Set it in markup or before Load on every request, or the layout
    ''' falls back to inline.
    ''' </summary>
    Private _LabelLocation As LabelLocation

    ''' <summary>
    ''' Gets or sets the location of the labels.
    ''' </summary>
    ''' <value>An enumerated value indicating whether the labels are located 
    ''' above the controls or lined up with them.
    ''' </value>
    ''' <returns>An enumerated value indicating whether the labels are located 
    ''' above the controls or lined up with them.
    ''' </returns>
    Public Property Location() As LabelLocation
        Get
            Return _LabelLocation
        End Get
        Set(ByVal Value As LabelLocation)
            _LabelLocation = Value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Gets or sets the earliest start time.
    ''' </summary>
    ''' <value>A .Net DateTime variable indicating the earliest start time.
    ''' The default setting is 12:00 AM</value>
    ''' <returns>A .Net DateTime variable representing the earliest start time.</returns>
    ''' <remarks>Only the time purtion of the variable is used in setting/getting.
    ''' The time portion can be 12AM-11:59PM, and anything outside of this will cause the 
    ''' control to error.
    ''' </remarks>
    Public Property MinStartTime() As DateTime
        Get
            Dim result As Object = ViewState("MinStartTime")
            If result Is Nothing Then
                ' Midnight on 1/1/1900, the same date TimeBoxes builds, so whole DateTime values
                ' compare by time alone.
                Return CType("1/1/1900 0:00 AM", DateTime)
            Else
                Return CType(result, DateTime)
            End If

        End Get
        Set(ByVal Value As DateTime)
            ' The whole DateTime is stored, date included; only a 1/1/1900 date lines up with
            ' times read from the boxes.
            ViewState("MinStartTime") = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the latest end time.
    ''' </summary>
    ''' <value>A .Net DateTime variable indicating the latest end time.
    ''' The default setting is 11:59 PM</value>
    ''' <returns>A .Net DateTime variable representing the latest end time.</returns>
    ''' <remarks>Only the time purtion of the variable is used in setting/getting.
    ''' The time portion can be 12AM-11:59PM, and anything outside of this will cause the 
    ''' control to error.
    ''' </remarks>
    Public Property MaxEndTime() As DateTime
        Get
            Dim result As Object = ViewState("MaxEndTime")
            If result Is Nothing Then
                ' 11:59 PM on 1/1/1900, matching the date base of the default start.
                Return CType("1/1/1900 11:59 PM", DateTime)
            Else
                Return CType(result, DateTime)
            End If

        End Get
        Set(ByVal Value As DateTime)
            ViewState("MaxEndTime") = Value
        End Set
    End Property
#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Applied on every Load, postbacks included, so the layout follows Location as set for
        ' this request.
        Call LocateLabels()
    End Sub

    ''' <summary>
    ''' Enables or disables both the start and end time controls
    ''' </summary>
    ''' <param name="State">Boolean</param>
    Private Sub Enable(ByVal State As Boolean)
        tBoxStartTime.Enabled = State
        tBoxEndTime.Enabled = State
    End Sub

#Region "Location of Labels"

    ''' <summary>
    ''' locates the labels above or inline with respect to the text boxes in which to
    ''' input the time.
    ''' </summary>
    Private Sub LocateLabels()
        ' Above shows the header row and hides the inline labels. Any other value, including 0,
        ' does the reverse.
        If _LabelLocation = LabelLocation.Above Then
            trLabelsTop.Visible = True
            lblHStart.Visible = False
            lblHEnd.Visible = False
        Else
            trLabelsTop.Visible = False
            lblHStart.Visible = True
            lblHEnd.Visible = True
        End If

    End Sub
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Sets the Start Time control's AM/PM to PM
    ''' </summary>
    Public Sub SetStartPM()
        ' SetAP selects AM for any string but "PM", so this only ever moves the list to PM.
        tBoxStartTime.SetAP("PM")
    End Sub

    ''' <summary>
    ''' Sets the End Time control's AM/PM to PM
    ''' </summary>
    Public Sub SetEndPM()
        tBoxEndTime.SetAP("PM")
    End Sub
#End Region

End Class
