Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml.Linq

''' <summary>
''' A host of ContactsLib, doing a host's part in order and printing every return value and
''' callback. Run it from the output folder, where Connect.exe is: mono ContactsExample.exe; with
''' -screens it also opens the service's Configure and AddressBook screens.
''' </summary>
Module Example

    ''' <summary>
    ''' Signature the library calls back with: event type, the reference an async call returned, and
    ''' an XML payload marshalled as a UTF-16 string.
    ''' </summary>
    Private Delegate Sub Callback(ByVal iEvent As Integer, ByVal iRef As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal sXml As String)

    ' Kept referenced for as long as the library holds its native pointer.
    Private m_Callback As Callback = AddressOf OnCallback
    ''' <summary>
    ''' Manual reset, so once the Login event sets it, it stays signalled.
    ''' </summary>
    Private m_Login As New ManualResetEvent(False)
    ''' <summary>
    ''' Auto reset, so each wait below consumes one search or action reply.
    ''' </summary>
    Private m_Reply As New AutoResetEvent(False)
    Private m_ContactId As String = ""

    ''' <summary>
    ''' Runs on a library thread. Event 1 releases the login wait; 3 keeps the reply's first Id
    ''' element, if any, and releases the reply wait; 4 only releases it. Other events are just
    ''' printed.
    ''' </summary>
    Private Sub OnCallback(ByVal iEvent As Integer, ByVal iRef As Integer, ByVal sXml As String)
        Console.WriteLine("Callback " & iEvent & ", ref " & iRef & ": " & sXml)
        Select Case iEvent
            Case 1 : m_Login.Set()
            Case 3
                Dim xId As XElement = XDocument.Parse(sXml).Descendants("Id").FirstOrDefault
                If xId IsNot Nothing Then m_ContactId = xId.Value
                m_Reply.Set()
            Case 4 : m_Reply.Set()
        End Select
    End Sub

    ''' <summary>
    ''' Unmanaged UTF-16 buffer of iChars spaces; GetAddressBooks and GetActions take its length up
    ''' to the null as capacity.
    ''' </summary>
    Private Function Buffer(ByVal iChars As Integer) As IntPtr
        Return Marshal.StringToHGlobalUni(New String(" "c, iChars))
    End Function

    Public Sub Main()
        Dim oContacts As New ContactsLib.Contacts
        Dim pBuffer As IntPtr = Buffer(8192)
        Dim iResult As Integer

        Console.WriteLine("SetCallback: " & oContacts.SetCallback(Marshal.GetFunctionPointerForDelegate(m_Callback).ToInt64))
        Console.WriteLine("ConnectAsync: " & oContacts.ConnectAsync("44", "EnglishUK", "EXAMPLE"))
        ' On a 120 s timeout the run carries on anyway.
        m_Login.WaitOne(120000)

        iResult = oContacts.GetAddressBooks(pBuffer.ToInt64)
        ' A negative error return is clamped to zero characters, so nothing is read.
        Console.WriteLine("GetAddressBooks: " & iResult & " " & Marshal.PtrToStringUni(pBuffer, Math.Max(iResult, 0)))
        ' A reply longer than 16 characters returns InvalidArgument and writes nothing.
        Console.WriteLine("GetAddressBooks into 16 characters: " & oContacts.GetAddressBooks(Buffer(16).ToInt64))

        Console.WriteLine("SearchAsync: " & oContacts.SearchAsync("", "<Filter><Who>Alice</Who></Filter>"))
        ' If the search reply had no Id, m_ContactId stays empty for the calls below.
        m_Reply.WaitOne(30000)

        iResult = oContacts.GetActions(m_ContactId, pBuffer.ToInt64)
        Console.WriteLine("GetActions: " & iResult & " " & Marshal.PtrToStringUni(pBuffer, Math.Max(iResult, 0)))
        Console.WriteLine("DoActionAsync: " & oContacts.DoActionAsync("ShowContact", m_ContactId, ""))
        m_Reply.WaitOne(30000)

        ' Returns a GDI bitmap handle, or OK when the contact has no picture.
        Console.WriteLine("GetPicture: " & oContacts.GetPicture(48, m_ContactId))
        Console.WriteLine("SetState: " & oContacts.SetState(0, 1, 0))
        ' Text compare makes -screens match in any case.
        If InStr(Command(), "-screens", CompareMethod.Text) > 0 Then
            Console.WriteLine("Configure: " & oContacts.Configure("Contacts"))
            Console.WriteLine("AddressBook: " & oContacts.AddressBook("Address book", "<Filter/>"))
        End If
        Console.WriteLine("Disconnect: " & oContacts.Disconnect())
    End Sub

End Module
