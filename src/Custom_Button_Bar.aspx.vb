' Builds a bar of up to seven script-driven buttons from CustomButtonBar.xml, which sits in the
' same folder as the requested page. Page_Load loads the XML and hands it to GetButtons.
' GetButtons searches the tree recursively and passes each CustomButton element to
' GetButtonProperties. That method turns the element into a CustomButton object and appends it to
' oCollection. Page_Load then walks the collection in document order and fills the numbered image
' and literal slots, so GetButtons must finish before that loop runs.
Imports System.Configuration
Imports System.Xml

Public Class Custom_Button_Bar
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' One-based Visual Basic Collection of CustomButton objects, appended in document order by
    ''' GetButtonProperties. A new page object is created for each request, so it starts empty every
    ''' time.
    ''' </summary>
    Private oCollection As New Microsoft.VisualBasic.Collection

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
    ''' Gets an onload attribute calling cmdToggle() when ShowCustomButtonBar is numeric and not 1.
    ''' </summary>
    Protected WithEvents pgBody As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Slots are looked up by name as "imgCB" &amp; i, so each numeric suffix must match a button's
    ''' position in the XML.
    ''' </summary>
    Protected WithEvents imgCB1 As System.Web.UI.WebControls.Image
    Protected WithEvents imgCB2 As System.Web.UI.WebControls.Image
    Protected WithEvents imgCB3 As System.Web.UI.WebControls.Image
    Protected WithEvents imgCB4 As System.Web.UI.WebControls.Image
    Protected WithEvents imgCB5 As System.Web.UI.WebControls.Image
    Protected WithEvents imgCB6 As System.Web.UI.WebControls.Image
    Protected WithEvents imgCB7 As System.Web.UI.WebControls.Image
    ''' <summary>
    ''' Receives the button text for the slot with the same number.
    ''' </summary>
    Protected WithEvents ltCB1 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCB2 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCB3 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCB4 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCB5 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCB6 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCB7 As System.Web.UI.WebControls.Literal
    ''' <summary>
    ''' Receives the script for the slot with the same number, either ButtonCommand or a built
    ''' window.open call.
    ''' </summary>
    Protected WithEvents ltCBCommand1 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCBCommand2 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCBCommand3 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCBCommand4 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCBCommand5 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCBCommand6 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltCBCommand7 As System.Web.UI.WebControls.Literal

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Dim i As Integer
        Dim objCustomButton As CustomButton
        Dim imgCB As System.Web.UI.WebControls.Image
        Dim ltButtonText As System.Web.UI.WebControls.Literal
        Dim ltButtonCommand As System.Web.UI.WebControls.Literal

        ' For example, "C:\site\app\Custom_Button_Bar.aspx" is cut after its last backslash,
        ' giving "C:\site\app\CustomButtonBar.xml". This relies on backslash path separators.
        Dim strPath As String = Request.PhysicalPath
        Dim strCustomButtonBarXMLPath As String = (Left(strPath, InStrRev(strPath, "\")) & "CustomButtonBar.xml")

        Dim xmlDoc As New System.Xml.XmlDocument

        ' A missing or malformed file throws here, and nothing in Page_Load catches it.
        xmlDoc.Load(strCustomButtonBarXMLPath)

        GetButtons(xmlDoc.ChildNodes, 0)

        ' All slots are hidden first so that slots with no matching button stay hidden; the loop
        ' re-shows only buttons that have an ImageURL.
        imgCB1.Visible = False
        imgCB2.Visible = False
        imgCB3.Visible = False
        imgCB4.Visible = False
        imgCB5.Visible = False
        imgCB6.Visible = False
        imgCB7.Visible = False

        ' i starts at 1 because Collection indexing and the control name suffixes are both
        ' one-based.
        For i = 1 To oCollection.Count
            objCustomButton = oCollection.Item(i)
            imgCB = Me.FindControl("imgCB" & i.ToString)
            ltButtonText = Me.FindControl("ltCB" & i.ToString)
            ltButtonCommand = Me.FindControl("ltCBCommand" & i.ToString)

            ' A button with no ImageURL element keeps Nothing here, which Visual Basic treats as
            ' equal to "", so its image is hidden.
            If objCustomButton.ImageURL = "" Then
                imgCB.Visible = False
            Else
                imgCB.Visible = True
                imgCB.ImageUrl = objCustomButton.ImageURL
                imgCB.AlternateText = objCustomButton.ImageMouseOver
            End If

            ltButtonText.Text = objCustomButton.ButtonText

            ' ButtonCommand takes precedence over ButtonURL. If both are empty, the literal keeps
            ' whatever text the markup gave it.
            If objCustomButton.ButtonCommand <> "" Then
                ltButtonCommand.Text = objCustomButton.ButtonCommand
            ElseIf objCustomButton.ButtonURL <> "" Then
                'build URL Command
                ltButtonCommand.Text = "window.open('" & objCustomButton.ButtonURL & "'"
                If objCustomButton.ButtonTarget <> "" Then
                    ltButtonCommand.Text = ltButtonCommand.Text & ", '" & objCustomButton.ButtonTarget & "'"
                End If
                If objCustomButton.ButtonFeatures <> "" Then
                    ltButtonCommand.Text = ltButtonCommand.Text & ", '" & objCustomButton.ButtonFeatures & "'"
                End If
                ltButtonCommand.Text = ltButtonCommand.Text & ")"
            End If
        Next

        ' The IsNumeric check keeps CInt from throwing on a missing or non-numeric setting; in
        ' that case onload is left unchanged.
        If IsNumeric(ConfigurationSettings.AppSettings.Item("ShowCustomButtonBar")) Then
            If CInt(ConfigurationSettings.AppSettings.Item("ShowCustomButtonBar")) <> 1 Then
                'Add javascript to main menu's toggle commands to expand popup preview menu
                pgBody.Attributes.Add("onload", "cmdToggle();")
            End If
        End If

        ' Binds any data-binding expressions in the markup after all slots are set.
        Page.DataBind()
    End Sub

    ''' <summary>
    ''' Depth-first walk over the nodes. A CustomButton element is handed off and not searched
    ''' further, while any other node with children is descended into, so buttons can be nested at
    ''' any depth.
    ''' </summary>
    Function GetButtons(ByVal objNodeList As XmlNodeList, ByVal intLevel As Integer) As String
        Dim objMenuNode As XmlNode

        For Each objMenuNode In objNodeList
            If objMenuNode.Name = "CustomButton" Then
                GetButtonProperties(objMenuNode.ChildNodes)
            ElseIf objMenuNode.HasChildNodes = True Then
                intLevel = (intLevel + 1)
                GetButtons(objMenuNode.ChildNodes, intLevel)
            End If
        Next
    End Function

    ''' <summary>
    ''' Reads only the child element names listed below and ignores all others. If a name repeats,
    ''' the last value wins. InnerXml keeps inner markup and entity escapes exactly as written. One
    ''' button is always added, even when no child matches.
    ''' </summary>
    Function GetButtonProperties(ByVal objNodeList As XmlNodeList) As String
        Dim objNode As XmlNode, objCustomButton As CustomButton
        objCustomButton = New CustomButton

        For Each objNode In objNodeList
            If objNode.Name = "ButtonText" Then
                objCustomButton.ButtonText = objNode.InnerXml
            End If
            If objNode.Name = "ImageURL" Then
                objCustomButton.ImageURL = objNode.InnerXml
            End If
            If objNode.Name = "ImageMouseOver" Then
                objCustomButton.ImageMouseOver = objNode.InnerXml
            End If
            If objNode.Name = "ButtonURL" Then
                objCustomButton.ButtonURL = objNode.InnerXml
            End If
            If objNode.Name = "ButtonTarget" Then
                objCustomButton.ButtonTarget = objNode.InnerXml
            End If
            If objNode.Name = "ButtonFeatures" Then
                objCustomButton.ButtonFeatures = objNode.InnerXml
            End If
            If objNode.Name = "ButtonCommand" Then
                objCustomButton.ButtonCommand = objNode.InnerXml
            End If
        Next

        ' Appending here fixes the button's slot number, which is its position in document order.
        oCollection.Add(objCustomButton)
    End Function

End Class

''' <summary>
''' Plain data holder for one button. The page code in this class never sets ButtonID.
''' </summary>
Public Class CustomButton
    Private _intButtonID As Integer
    Private _strButtonText As String
    Private _strImageURL As String
    Private _strImageMouseOver As String
    Private _strButtonURL As String
    Private _strButtonTarget As String
    Private _strButtonFeatures As String
    Private _strButtonCommand As String

    Public Property [ButtonID]() As Integer
        Get
            Return _intButtonID
        End Get
        Set(ByVal Value As Integer)
            _intButtonID = Value
        End Set
    End Property

    Public Property [ButtonText]() As String
        Get
            Return _strButtonText
        End Get
        Set(ByVal Value As String)
            _strButtonText = Value
        End Set
    End Property

    Public Property [ImageURL]() As String
        Get
            Return _strImageURL
        End Get
        Set(ByVal Value As String)
            _strImageURL = Value
        End Set
    End Property

    Public Property [ImageMouseOver]() As String
        Get
            Return _strImageMouseOver
        End Get
        Set(ByVal Value As String)
            _strImageMouseOver = Value
        End Set
    End Property

    Public Property [ButtonURL]() As String
        Get
            Return _strButtonURL
        End Get
        Set(ByVal Value As String)
            _strButtonURL = Value
        End Set
    End Property

    Public Property [ButtonTarget]() As String
        Get
            Return _strButtonTarget
        End Get
        Set(ByVal Value As String)
            _strButtonTarget = Value
        End Set
    End Property

    Public Property [ButtonFeatures]() As String
        Get
            Return _strButtonFeatures
        End Get
        Set(ByVal Value As String)
            _strButtonFeatures = Value
        End Set
    End Property

    Public Property [ButtonCommand]() As String
        Get
            Return _strButtonCommand
        End Get
        Set(ByVal Value As String)
            _strButtonCommand = Value
        End Set
    End Property

End Class
