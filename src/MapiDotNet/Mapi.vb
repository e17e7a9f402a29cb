' Sends an e-mail through the Simple MAPI function MAPISendMail in mapi32.dll, with the mail
' client's compose dialog open. Callers fill the recipient lists, subject, body and attachment
' paths, then call Send. Send turns recipients and files into descriptor structures, copies them
' into unmanaged blocks and points a fresh MapiMessage at them. A separate STA thread loads the
' DLL, calls MAPISendMail and unloads it, while Send waits on Join and only then frees the blocks.
' Exceptions from that thread are rethrown to Send's caller, and MAPI return codes above the
' user-abort code become a MapiException.
Option Explicit On
Imports System.Threading
Imports System.IO
Imports System.Runtime.InteropServices

Public Class Mapi
    ' Set up internal storage variables
    Private m_message As MapiMessage
    Private m_thread As Thread = Nothing
    ''' <summary>
    ''' Send never clears the recipient lists, so they carry over to later Send calls unless callers
    ''' empty them through the properties.
    ''' </summary>
    Private m_toRecips As New List(Of MapiRecipient)
    Private m_ccRecips As New List(Of MapiRecipient)
    Private m_bccRecips As New List(Of MapiRecipient)
    Private m_subject As String = ""
    Private m_body As String = ""
    ''' <summary>
    ''' AddAttachment checks that each path exists, but paths added straight through the Attachments
    ''' property skip that check.
    ''' </summary>
    Private m_attachments As New List(Of String)
#Region "MAPI Constants"
    ''' <summary>
    ''' These are Simple MAPI flags, recipient classes and return codes. The methods here read only
    ''' MAPI_TO, MAPI_CC, MAPI_BCC, MAPI_DIALOG and MAPI_E_USER_ABORT.
    ''' </summary>
    Private Const MAPI_AB_NOMODIFY = &H400
    Private Const MAPI_BCC = 3
    Private Const MAPI_BODY_AS_FILE = &H200
    Private Const MAPI_CC = 2
    Private Const MAPI_DIALOG = &H8
    Private Const MAPI_E_AMBIGUOUS_RECIPIENT = 21
    Private Const MAPI_E_AMBIG_RECIP = 21
    Private Const MAPI_E_ATTACHMENT_NOT_FOUND = 11
    Private Const MAPI_E_ATTACHMENT_OPEN_FAILURE = 12
    Private Const MAPI_E_ATTACHMENT_WRITE_FAILURE = 13
    Private Const MAPI_E_BAD_RECIPTYPE = 15
    Private Const MAPI_E_BLK_TOO_SMALL = 6
    Private Const MAPI_E_DISK_FULL = 4
    Private Const MAPI_E_FAILURE = 2
    Private Const MAPI_E_INSUFFICIENT_MEMORY = 5
    Private Const MAPI_E_INVALID_EDITFIELDS = 24
    Private Const MAPI_E_INVALID_MESSAGE = 17
    Private Const MAPI_E_INVALID_RECIPS = 25
    Private Const MAPI_E_INVALID_SESSION = 19
    Private Const MAPI_E_LOGIN_FAILURE = 3
    Private Const MAPI_E_LOGON_FAILURE = 3
    Private Const MAPI_E_MESSAGE_IN_USE = 22
    Private Const MAPI_E_NETWORK_FAILURE = 23
    Private Const MAPI_E_NO_MESSAGES = 16
    Private Const MAPI_E_NOT_SUPPORTED = 26
    Private Const MAPI_E_TEXT_TOO_LARGE = 18
    Private Const MAPI_E_TOO_MANY_FILES = 9
    Private Const MAPI_E_TOO_MANY_RECIPIENTS = 10
    Private Const MAPI_E_TOO_MANY_SESSIONS = 8
    Private Const MAPI_E_TYPE_NOT_SUPPORTED = 20
    Private Const MAPI_E_UNKNOWN_RECIPIENT = 14
    Private Const MAPI_ENVELOPE_ONLY = &H40
    Private Const MAPI_FORCE_DOWNLOAD = &H1000
    Private Const MAPI_GUARANTEE_FIFO = &H100
    Private Const MAPI_LOGOFF_SHARED = 1
    Private Const MAPI_LOGOFF_UI = 2
    Private Const MAPI_LOGON_UI = &H1
    Private Const MAPI_NEW_SESSION = &H2
    Private Const MAPI_OLE = &H1
    Private Const MAPI_OLE_STATIC = &H2
    Private Const MAPI_ORIG = 0
    Private Const MAPI_PEEK = &H80
    Private Const MAPI_RECEIPT_REQUESTED = &H2
    Private Const MAPI_SENT = &H4
    Private Const MAPI_SUPPRESS_ATTACH = &H800
    Private Const MAPI_TO = 1
    Private Const MAPI_UNREAD = &H1
    Private Const MAPI_UNREAD_ONLY = &H20
    Private Const MAPI_USER_ABORT = 1
    Private Const MAPI_E_USER_ABORT = MAPI_USER_ABORT
    Private Const SUCCESS_SUCCESS = &H0
#End Region

#Region "External DLL Calls"

    ''' <summary>
    ''' LoadLibrary and GetProcAddress bind MAPISendMail at run time, so a missing mapi32.dll
    ''' surfaces only when Send runs.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="LoadLibrary", SetLastError:=True)> _
    Private Shared Function LoadLibrary(ByVal lpFileName As String) As IntPtr
    End Function

    Private Declare Function GetProcAddress Lib "kernel32.dll" (ByVal hModule As IntPtr, ByVal procName As String) As IntPtr

    <DllImport("kernel32.dll", EntryPoint:="FreeLibrary", SetLastError:=True)> _
    Public Shared Function FreeLibrary(ByVal hModule As IntPtr) As Boolean
    End Function

    Private Delegate Function MAPILogoffDelegate(ByVal Session As IntPtr, _
     ByVal UIParam As IntPtr, ByVal Flags As Integer, _
     ByVal Reserved As Integer) As Integer
    Private MAPILogoff As MAPILogoffDelegate

    Private Delegate Function MAPILogonDelegate(ByVal UIParam As IntPtr, _
     ByVal User As String, ByVal Password As String, _
     ByVal Flags As Integer, ByVal Reserved As Integer, _
     ByRef Session As IntPtr) As Integer
    Private MAPILogon As MAPILogonDelegate

    ''' <summary>
    ''' MapiMessage is a class, so the marshaler passes a pointer to a laid-out copy, which matches
    ''' the native function's message pointer parameter.
    ''' </summary>
    Private Delegate Function MAPISendMailDelegate(ByVal Session As IntPtr, ByVal hwnd As IntPtr, _
        ByVal Message As MapiMessage, _
        ByVal Flags As Integer, _
        ByVal Reserved As Integer) As Integer
    Private MAPISendMail As MAPISendMailDelegate

#End Region

#Region "Sendmail Internal Parameters"

    ''' <summary>
    ''' Send fills m_recpts and AllocRecipients reads it, so Send must assign it before calling
    ''' AllocRecipients.
    ''' </summary>
    Private m_recpts() As MapiRecipDesc
    Private m_files() As MapiFileDesc
    ''' <summary>
    ''' Both handles stay zero in this class, so MAPISendMail receives no session and no parent
    ''' window.
    ''' </summary>
    Private m_session As IntPtr = IntPtr.Zero
    Private m_winhandle As IntPtr = IntPtr.Zero

#End Region

    Private m_outlook As Boolean = False

#Region "Public Interface"
    Public ReadOnly Property ToRecipients() As List(Of MapiRecipient)
        Get
            Return m_toRecips
        End Get
    End Property

    Public ReadOnly Property CcRecipients() As List(Of MapiRecipient)
        Get
            Return m_ccRecips
        End Get
    End Property

    Public ReadOnly Property BccRecipients() As List(Of MapiRecipient)
        Get
            Return m_bccRecips
        End Get
    End Property

    Public Overridable Property Subject() As String
        Get
            Return m_subject
        End Get
        Set(ByVal Value As String)
            m_subject = Value
        End Set
    End Property

    Public Overridable Property Body() As String
        Get
            Return m_body
        End Get
        Set(ByVal Value As String)
            m_body = Value
        End Set
    End Property

    Public ReadOnly Property Attachments() As List(Of String)
        Get
            Return m_attachments
        End Get
    End Property

    'Add a recipient
    Public Sub AddToRecipient(ByVal email As String)
        AddToRecipient(Nothing, email)
    End Sub

    ''' <summary>
    ''' The name may be Nothing or empty. MapiRecipient then leaves Name unset, and getRecipients
    ''' later uses the address as the display name.
    ''' </summary>
    Public Overridable Sub AddToRecipient(ByVal name As String, ByVal email As String)
        Dim recipient As New MapiRecipient(name, email)
        m_toRecips.Add(recipient)
    End Sub

    Public Sub AddCcRecipient(ByVal email As String)
        AddCcRecipient(Nothing, email)
    End Sub

    Public Overridable Sub AddCcRecipient(ByVal name As String, ByVal email As String)
        Dim recipient As New MapiRecipient(name, email)
        m_ccRecips.Add(recipient)
    End Sub

    Public Sub AddBccRecipient(ByVal email As String)
        AddBccRecipient(Nothing, email)
    End Sub

    Public Overridable Sub AddBccRecipient(ByVal name As String, ByVal email As String)
        Dim recipient As New MapiRecipient(name, email)
        m_bccRecips.Add(recipient)
    End Sub

    'Add an attachment
    Public Overridable Sub AddAttachment(ByVal filename As String)
        ' Existence is checked once, when the path is added, and not again at Send.
        If File.Exists(filename) Then
            m_attachments.Add(filename)
        Else
            Throw New MapiException("File does not exist.")
        End If
    End Sub

    'Send off the message
    Public Overridable Sub Send()
        'Message structure, made anew so that nothing of an earlier Send is sent again
        m_message = New MapiMessage()

        'Recipients and file structures
        Dim al As New ArrayList
        ' Recipients go into one list in To, Cc, Bcc order, each tagged with its MAPI class.
        al.AddRange(getRecipients(MAPI_TO, m_toRecips))
        al.AddRange(getRecipients(MAPI_CC, m_ccRecips))
        al.AddRange(getRecipients(MAPI_BCC, m_bccRecips))
        ' With 2 To recipients and 1 Bcc recipient, m_recpts holds 3 entries whose recipClass
        ' values are 1, 1 and 3.
        m_recpts = CType(al.ToArray(GetType(MapiRecipDesc)), MapiRecipDesc())

        ' recipCount is passed ByRef, so AllocRecipients writes the count straight into the
        ' message. With no recipients, recips stays zero and recipCount stays 0.
        If al.Count > 0 Then m_message.recips = AllocRecipients(m_message.recipCount)

        m_message.subject = m_subject
        m_message.noteText = m_body

        ' The paths are copied into an ArrayList because AllocAttachments takes that type.
        ' fileCount is set through ByRef, as with recipients.
        If m_attachments.Count > 0 Then
            Dim files As New ArrayList
            For Each strFileName As String In m_attachments
                files.Add(strFileName)
            Next
            m_message.files = AllocAttachments(files, m_message.fileCount)
        End If

        'Starting a thread here due to the fact TOM_STA has no affect when running on 
        'a version of the OS which doesn't support MultiThreadingApartment(2000)
        ' What sendInternal throws on its thread is kept, to be thrown to Send's caller.
        Dim sendError As Exception = Nothing
        ' The lambda catches everything, because an exception left unhandled on a worker thread
        ' would end the process instead of reaching Send's caller.
        m_thread = New Thread(Sub()
                                  Try
                                      sendInternal()
                                  Catch ex As Exception
                                      sendError = ex
                                  End Try
                              End Sub)
        ' This must come before Start, since the apartment state cannot change once the thread
        ' runs. TrySetApartmentState returns False instead of throwing when it fails.
        m_thread.TrySetApartmentState(ApartmentState.STA)
        m_thread.Start()
        ' Join keeps the unmanaged blocks alive until MAPISendMail has returned on the worker
        ' thread.
        m_thread.Join()
        ' The blocks are freed before any rethrow, so a failed send still releases them.
        FreeBlock(m_message.recips, m_message.recipCount, GetType(MapiRecipDesc))
        FreeBlock(m_message.files, m_message.fileCount, GetType(MapiFileDesc))
        ' Rethrowing here starts the stack trace in Send rather than inside sendInternal.
        If sendError IsNot Nothing Then Throw sendError

    End Sub

#End Region

#Region "Sendmail Internal Support Functions"
    ''' <summary>
    ''' Builds one MapiRecipDesc per recipient. A recipient with Email E and no Name gets name E and
    ''' address E. One with neither value leaves both fields Nothing.
    ''' </summary>
    Private Function getRecipients(ByVal type As Integer, ByVal recipients As List(Of MapiRecipient)) As ArrayList


        Dim al As New ArrayList
        Dim recipDesc As MapiRecipDesc


        For Each m As MapiRecipient In recipients
            recipDesc = New MapiRecipDesc()
            If Not String.IsNullOrEmpty(m.Name) Then
                recipDesc.name = m.Name
            ElseIf Not String.IsNullOrEmpty(m.Email) Then
                recipDesc.name = m.Email
            End If

            If Not String.IsNullOrEmpty(m.Email) Then
                recipDesc.address = m.Email
            End If

            recipDesc.recipClass = type
            al.Add(recipDesc)
        Next

        Return al
    End Function

    ''' <summary>
    ''' Runs on the STA thread that Send starts, and reads m_message only after Send has finished
    ''' filling it.
    ''' </summary>
    Private Sub sendInternal()
        Dim Err As Long

        Dim pInst As IntPtr
        ' windir is made to end with a backslash so the folder names can be appended to it.
        Dim PathData As String = Environment.GetEnvironmentVariable("windir")
        If Not PathData.EndsWith("\") Then
            PathData += "\"
        End If

        'Check if running 64bits
        If Directory.Exists(PathData + "SysWOW64") Then
            If IntPtr.Size = 8 Then
                pInst = LoadLibrary(PathData + "System32\mapi32.dll")
            Else
                pInst = LoadLibrary(PathData + "SysWOW64\mapi32.dll")
            End If
        Else
            pInst = LoadLibrary(PathData + "System32\mapi32.dll")
        End If

        ' If LoadLibrary failed, pInst is zero and GetProcAddress also returns zero, so this one
        ' check covers both failures.
        Dim func As IntPtr = GetProcAddress(pInst, "MAPISendMail")
        If func = IntPtr.Zero Then
            If pInst <> IntPtr.Zero Then FreeLibrary(pInst)
            Throw New MapiException("MAPISendMail could not be loaded from mapi32.dll.")
        End If
        MAPISendMail = CType(Marshal.GetDelegateForFunctionPointer(func, GetType(MAPISendMailDelegate)), MAPISendMailDelegate)

        ' MAPI_DIALOG makes the mail client show its compose window so the user can edit and send
        ' the message.
        Err = MAPISendMail(m_session, m_winhandle, m_message, MAPI_DIALOG, 0)

        ' The bound delegate points into this module, so it is rebound on every call and not used
        ' after FreeLibrary.
        FreeLibrary(pInst)

        ' A result of 0 means success and 1 means the user cancelled; both return quietly. A
        ' higher code such as 2 (MAPI_E_FAILURE) throws with "Error code is: 2".
        If Err > MAPI_E_USER_ABORT Then
            Throw New MapiException("A problem occurred using MAPI. Error code is: " & Err)
        End If

    End Sub

    'Convert the array of recipient structures into an unmanaged 
    'chunk of memory and return a pointer to the memory
    Private Function AllocRecipients(ByRef recipCount As Integer) As IntPtr


        Dim p As IntPtr
        Dim l As Long

        ' The count is reset first, so the early return leaves the message reporting no
        ' recipients.
        recipCount = 0

        If m_recpts.Length = 0 Then
            Return IntPtr.Zero
        End If

        Dim structSize As Integer

        structSize = Marshal.SizeOf(GetType(MapiRecipDesc))
        ' This is one contiguous array of structures. In a 64-bit process MapiRecipDesc takes 40
        ' bytes, so 3 recipients need 120 bytes; in a 32-bit process each takes 24 bytes.
        p = Marshal.AllocHGlobal(m_recpts.Length * structSize)

        l = p.ToInt64()

        For Each r As MapiRecipDesc In m_recpts
            ' fDeleteOld is False because the block is fresh from AllocHGlobal and holds no old
            ' strings. Each call allocates the name and address strings that FreeBlock later
            ' releases.
            Marshal.StructureToPtr(r, New IntPtr(l), False)
            l += structSize
        Next
        recipCount = m_recpts.Length

        Return p
    End Function

    'Release a block made by AllocRecipients or AllocAttachments with the strings marshaled into it
    Private Sub FreeBlock(ByVal p As IntPtr, ByVal count As Integer, ByVal type As Type)
        ' A zero pointer means the message had no such block. DestroyStructure frees the strings
        ' inside each element, which FreeHGlobal alone would not, so count must equal the number
        ' of elements written.
        If p = IntPtr.Zero Then Return
        Dim structSize As Integer = Marshal.SizeOf(type)
        For i As Integer = 0 To count - 1
            Marshal.DestroyStructure(New IntPtr(p.ToInt64() + i * structSize), type)
        Next
        Marshal.FreeHGlobal(p)
    End Sub

    'Convert the array of file attachment descriptor structures into an
    'an unmanaged chunk of memory and return a pointer to the memory
    Private Function AllocAttachments(ByVal attachments As ArrayList, ByRef fileCount As Integer) As IntPtr
        Dim p As IntPtr
        Dim l As Long

        fileCount = 0

        If attachments.Count = 0 Then
            Return IntPtr.Zero
        End If

        Dim structSize As Integer

        structSize = Marshal.SizeOf(GetType(MapiFileDesc))
        p = Marshal.AllocHGlobal(attachments.Count * structSize)

        Dim fileDesc As New MapiFileDesc
        ' One descriptor is reused for every file. Position -1 tells MAPI not to place the
        ' attachment at a character position in the body. name is the bare file name and path is
        ' the full path.
        fileDesc.position = -1
        l = p.ToInt64()

        For Each strFileName As String In attachments
            Dim f As New FileInfo(strFileName)
            fileDesc.name = f.Name
            fileDesc.path = f.FullName
            ' StructureToPtr copies the current field values, so changing fileDesc for the next
            ' file leaves earlier entries unchanged.
            Marshal.StructureToPtr(fileDesc, New IntPtr(l), False)

            l += structSize
        Next
        fileCount = attachments.Count

        Return p

    End Function

#End Region

#Region "Internal Structures"

    ''' <summary>
    ''' Fields are marshaled in declaration order, so their order and types must match the native
    ''' MapiFileDesc layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Class MapiFileDesc
        Public reserved As Integer
        Public flags As Integer
        Public position As Integer
        Public path As String
        Public name As String
        Public type As IntPtr
    End Class

    ''' <summary>
    ''' Send sets only subject, noteText and the recipient and file fields. The other strings stay
    ''' Nothing and marshal as null pointers.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Class MapiMessage
        Public reserved As Integer
        Public subject As String
        Public noteText As String
        Public messageType As String
        Public dateReceived As String
        Public conversationID As String
        Public flags As Integer
        Public originator As IntPtr
        Public recipCount As Integer
        Public recips As IntPtr
        Public fileCount As Integer
        Public files As IntPtr
    End Class

    <StructLayout(LayoutKind.Sequential)> Private Class MapiRecipDesc
        Public reserved As Integer
        Public recipClass As Integer
        Public name As String
        Public address As String
        Public eIDSize As Integer
        Public entryID As IntPtr
    End Class

#End Region
End Class

'Exception class for Mapi.Net internal errors
Public Class MapiException
    Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Keeps the wrapped exception's message and stores that exception as InnerException.
    ''' </summary>
    Public Sub New(ByVal ex As Exception)
        MyBase.New(ex.Message, ex)
    End Sub

End Class

''' <summary>
''' Holds one address and an optional display name, and ToString returns the address.
''' </summary>
Public Class MapiRecipient

    Private m_email As String
    Private m_display As String

    Public Property Email() As String
        Get
            Return m_email
        End Get
        Set(ByVal Value As String)
            m_email = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_display
        End Get
        Set(ByVal Value As String)
            m_display = Value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal email As String)
        Me.Email = email
    End Sub

    Public Sub New(ByVal name As String, ByVal email As String)
        ' An empty or Nothing name leaves Name as Nothing, which getRecipients treats as missing.
        If Not String.IsNullOrEmpty(name) Then
            Me.Name = name
        End If
        Me.Email = email
    End Sub

    Public Overrides Function ToString() As String
        Return Me.Email
    End Function

End Class
