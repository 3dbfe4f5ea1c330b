' Shows a standard message box without blocking the caller. Each shared Show call or constructor
' stores its arguments in fields and records which of twelve argument shapes was used, then starts
' a separate thread that calls MessageBox.Show. The box runs its own modal loop on that thread, so
' the calling thread returns at once and its windows keep responding. Every field must be set
' before ShowInNewThread runs, because the new thread reads the fields directly.
Imports System.Threading

Public Class ModelessMessageBox
    Private o_owner As IWin32Window
    Private s_text As String
    Private s_caption As String
    ''' <summary>
    ''' Fields that a shorter constructor leaves unset keep their enum default. ShowMessageBox then
    ''' picks an overload that does not pass them, so those defaults never reach MessageBox.
    ''' </summary>
    Private o_buttons As MessageBoxButtons
    Private o_icon As MessageBoxIcon
    Private o_defaultButton As MessageBoxDefaultButton
    Private o_options As MessageBoxOptions
    ''' <summary>
    ''' Records which constructor ran, so ShowMessageBox can call the MessageBox.Show overload with
    ''' the same arguments, the owner aside.
    ''' </summary>
    Private sigNum As signatureNumber

    '---------------------- Begin Constructors -----------------------------

    'Constructor--text only
    Public Sub New(ByVal text As String)
        ' The fields are filled before ShowInNewThread starts the thread, because the new thread
        ' reads them as soon as it runs. Calling ShowInNewThread earlier could let it see unset
        ' fields and pick the wrong overload.
        sigNum = signatureNumber.sig06
        Me.s_text = text
        Me.ShowInNewThread()
    End Sub

    'Constructor--text & caption
    Public Sub New(ByVal text As String, ByVal caption As String)
        sigNum = signatureNumber.sig05
        Me.s_text = text
        Me.s_caption = caption
        Me.ShowInNewThread()
    End Sub

    'Constructor--text, caption and buttons
    Public Sub New(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons)
        sigNum = signatureNumber.sig04
        Me.s_text = text
        Me.s_caption = caption
        Me.o_buttons = buttons
        Me.ShowInNewThread()
    End Sub

    'Constructor--text, caption, buttons and icon
    Public Sub New(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon)
        sigNum = signatureNumber.sig03
        Me.s_text = text
        Me.s_caption = caption
        Me.o_buttons = buttons
        Me.o_icon = icon
        Me.ShowInNewThread()
    End Sub

    'Constructor--text, caption, buttons, icon, defaultbutton
    Public Sub New(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton)
        sigNum = signatureNumber.sig02
        Me.s_text = text
        Me.s_caption = caption
        Me.o_buttons = buttons
        Me.o_icon = icon
        Me.o_defaultButton = defaultButton
        Me.ShowInNewThread()
    End Sub

    'Constructor--text, caption, buttons, icon, defaultbutton, options
    Public Sub New(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton, ByVal options As MessageBoxOptions)
        ' sig01 leads to the fullest MessageBox.Show call. The other constructors set fewer fields
        ' and leave the rest at their defaults.
        sigNum = signatureNumber.sig01
        Me.s_text = text
        Me.s_caption = caption
        Me.o_buttons = buttons
        Me.o_icon = icon
        Me.o_defaultButton = defaultButton
        Me.o_options = options
        Me.ShowInNewThread()
    End Sub

    'Constructor--owner, text
    Public Sub New(ByVal owner As IWin32Window, ByVal text As String)
        ' The owner's window belongs to the caller's thread, and a box shown with an owner
        ' disables it until the box is closed, so ShowMessageBox leaves the owner out.
        sigNum = signatureNumber.sig12
        Me.o_owner = owner
        Me.s_text = text
        Me.ShowInNewThread()
    End Sub

    'Constructor--owner, text & caption
    Public Sub New(ByVal owner As IWin32Window, ByVal text As String, ByVal caption As String)
        sigNum = signatureNumber.sig11
        Me.o_owner = owner
        Me.s_text = text
        Me.s_caption = caption
        Me.ShowInNewThread()
    End Sub

    'Constructor--owner, text, caption and buttons
    Public Sub New(ByVal owner As IWin32Window, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons)
        sigNum = signatureNumber.sig10
        Me.o_owner = owner
        Me.s_text = text
        Me.s_caption = caption
        Me.o_buttons = buttons
        Me.ShowInNewThread()
    End Sub

    'Constructor--owner, text, caption, buttons and icon
    Public Sub New(ByVal owner As IWin32Window, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon)
        sigNum = signatureNumber.sig09
        Me.o_owner = owner
        Me.s_text = text
        Me.s_caption = caption
        Me.o_buttons = buttons
        Me.o_icon = icon
        Me.ShowInNewThread()
    End Sub

    'Constructor--owner, text, caption, buttons, icon, defaultbutton
    Public Sub New(ByVal owner As IWin32Window, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton)
        sigNum = signatureNumber.sig08
        Me.o_owner = owner
        Me.s_text = text
        Me.s_caption = caption
        Me.o_buttons = buttons
        Me.o_icon = icon
        Me.o_defaultButton = defaultButton
        Me.ShowInNewThread()
    End Sub

    'Constructor--owner, text, caption, buttons, icon, defaultbutton, options
    Public Sub New(ByVal owner As IWin32Window, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton, ByVal options As MessageBoxOptions)
        ' sig07 reaches the same six-argument MessageBox.Show call as sig01. Only the stored owner
        ' differs.
        sigNum = signatureNumber.sig07
        Me.o_owner = owner
        Me.s_text = text
        Me.s_caption = caption
        Me.o_buttons = buttons
        Me.o_icon = icon
        Me.o_defaultButton = defaultButton
        Me.o_options = options
        Me.ShowInNewThread()
    End Sub
    '----------------- End Constructors ---------------------------

    '----------------- All .Show methods -------------------------
    'Text only
    Public Shared Overloads Sub Show(ByVal text As String)
        ' The instance is not kept here, but the started thread's delegate refers to it, so it
        ' stays alive until the box closes. The call returns immediately without a DialogResult,
        ' so the caller cannot learn which button was pressed.
        Dim m_msgBox As New ModelessMessageBox(text)
    End Sub

    'Text, caption
    Public Shared Overloads Sub Show(ByVal text As String, ByVal caption As String)
        Dim m_msgBox As New ModelessMessageBox(text, caption)
    End Sub

    'Text, caption, buttons
    Public Shared Overloads Sub Show(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons)
        Dim m_msgBox As New ModelessMessageBox(text, caption, buttons)
    End Sub

    'Text, caption, buttons, icon
    Public Shared Overloads Sub Show(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon)
        Dim m_msgBox As New ModelessMessageBox(text, caption, buttons, icon)
    End Sub

    'Text, caption, buttons, icon, defaultbutton
    Public Shared Overloads Sub Show(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton)
        Dim m_msgBox As New ModelessMessageBox(text, caption, buttons, icon, defaultButton)
    End Sub

    'Text, caption, buttons, icon, defaultbutton, options
    Public Shared Overloads Sub Show(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton, ByVal options As MessageBoxOptions)
        Dim m_msgBox As New ModelessMessageBox(text, caption, buttons, icon, defaultButton, options)
    End Sub

    'Owner, text
    Public Shared Overloads Sub Show(ByVal owner As IWin32Window, ByVal text As String)
        ' Returns as soon as the thread has started. The owner form stays usable while the box is
        ' open, and the box has no owner window.
        Dim m_msgBox As New ModelessMessageBox(owner, text)
    End Sub

    'Owner, text, caption
    Public Shared Overloads Sub Show(ByVal owner As IWin32Window, ByVal text As String, ByVal caption As String)
        Dim m_msgBox As New ModelessMessageBox(owner, text, caption)
    End Sub

    'Owner, text, caption, buttons
    Public Shared Overloads Sub Show(ByVal owner As IWin32Window, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons)
        Dim m_msgBox As New ModelessMessageBox(owner, text, caption, buttons)
    End Sub

    'Owner, text, caption, buttons, icon
    Public Shared Overloads Sub Show(ByVal owner As IWin32Window, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon)
        Dim m_msgBox As New ModelessMessageBox(owner, text, caption, buttons, icon)
    End Sub

    'Owner, text, caption, buttons, icon, defaultbutton
    Public Shared Overloads Sub Show(ByVal owner As IWin32Window, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton)
        Dim m_msgBox As New ModelessMessageBox(owner, text, caption, buttons, icon, defaultButton)
    End Sub

    'Owner, text, caption, buttons, icon, defaultbutton, options
    Public Shared Overloads Sub Show(ByVal owner As IWin32Window, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton, ByVal options As MessageBoxOptions)
        Dim m_msgBox As New ModelessMessageBox(owner, text, caption, buttons, icon, defaultButton, options)
    End Sub

    ''' <summary>
    ''' Each call starts exactly one thread, which stays blocked inside MessageBox.Show until the
    ''' user closes the box. A new Thread is a foreground thread by default, so an open box keeps
    ''' the process running even after the main form has closed.
    ''' </summary>
    Private Sub ShowInNewThread()
        'Create a new thread
        Dim t As Thread = New Thread(New ThreadStart(AddressOf ShowMessageBox))
        'Start the thread
        t.Start()
    End Sub

    ''' <summary>
    ''' Runs on the new thread. The Select maps sigNum to the MessageBox.Show overload that takes
    ''' the same arguments as the constructor, minus the owner. For example, New
    ''' ModelessMessageBox(form, "Saved", "Info") sets sig11, and this method then calls
    ''' MessageBox.Show("Saved", "Info"). The result of each call is discarded.
    ''' </summary>
    Private Sub ShowMessageBox()
        Select Case sigNum
            Case signatureNumber.sig01
                MessageBox.Show(Me.s_text, Me.s_caption, Me.o_buttons, Me.o_icon, Me.o_defaultButton, Me.o_options)
            Case signatureNumber.sig02
                MessageBox.Show(Me.s_text, Me.s_caption, Me.o_buttons, Me.o_icon, Me.o_defaultButton)
            Case signatureNumber.sig03
                MessageBox.Show(Me.s_text, Me.s_caption, Me.o_buttons, Me.o_icon)
            Case signatureNumber.sig04
                MessageBox.Show(Me.s_text, Me.s_caption, Me.o_buttons)
            Case signatureNumber.sig05
                MessageBox.Show(Me.s_text, Me.s_caption)
            Case signatureNumber.sig06
                MessageBox.Show(Me.s_text)
            Case signatureNumber.sig07
                MessageBox.Show(Me.s_text, Me.s_caption, Me.o_buttons, Me.o_icon, Me.o_defaultButton, Me.o_options)
            Case signatureNumber.sig08
                MessageBox.Show(Me.s_text, Me.s_caption, Me.o_buttons, Me.o_icon, Me.o_defaultButton)
            Case signatureNumber.sig09
                MessageBox.Show(Me.s_text, Me.s_caption, Me.o_buttons, Me.o_icon)
            Case signatureNumber.sig10
                MessageBox.Show(Me.s_text, Me.s_caption, Me.o_buttons)
            Case signatureNumber.sig11
                MessageBox.Show(Me.s_text, Me.s_caption)
            Case signatureNumber.sig12
                MessageBox.Show(Me.s_text)
        End Select
    End Sub

    ''' <summary>
    ''' Values run from 1 to 12, with none at 0, so an unassigned field matches no Case and shows
    ''' nothing. Every constructor assigns a value before starting the thread. sig01 to sig06 are
    ''' the owner-less shapes from longest to shortest, and sig07 to sig12 repeat them in the same
    ''' order for the owner constructors.
    ''' </summary>
    Private Enum signatureNumber
        sig01 = 1
        sig02 = 2
        sig03 = 3
        sig04 = 4
        sig05 = 5
        sig06 = 6
        sig07 = 7
        sig08 = 8
        sig09 = 9
        sig10 = 10
        sig11 = 11
        sig12 = 12
    End Enum

End Class
