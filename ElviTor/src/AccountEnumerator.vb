' Walks an array of devices and yields, through IEnumerator, only the entries that are present,
' match the given interface name according to AccountManagementGlobal.IsInterface, and are not
' disabled. The constructor records the array's upper bound. MoveNext advances a shared position
' past entries that do not qualify. Current reads the entry at that position, and Reset rewinds
' it.
Option Strict Off
Option Explicit On

Imports ElviTor.Common

Friend Class AccountEnumerator
    Implements IEnumerator

    Private m_Accounts() As Interfaces.IDevice
    Private m_Interface As String
    Private m_TotCount As Integer = 0
    Private m_Position As Integer = 0

    Public Sub New(ByVal _Accounts() As Interfaces.IDevice, ByVal _Interface As String)
        On Error GoTo [Catch]

        m_Accounts = _Accounts
        m_Interface = _Interface
        ' Stores the highest index, not the count: for a three-element array this is 2. Current
        ' and MoveNext compare it with the array's bound again on each call.
        m_TotCount = UBound(_Accounts)

        Exit Sub
[Catch]:
         ' Errors are reported through DealError, and execution resumes at the next statement
         ' instead of propagating.
         DealError(Err.Description & "  @  AccountEnumerator.New")
        Resume Next
    End Sub

    Public ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get
            On Error GoTo [Catch]

            If m_TotCount <> UBound(m_Accounts) Then
                Throw New InvalidOperationException("Collection has changed during enumeration.")
            ElseIf m_Position > m_TotCount Then
                Throw New InvalidOperationException("Enumeration value is invalid.")
            Else
                Return m_Accounts(m_Position)
            End If

            Exit Property
[Catch]:
             DealError(Err.Description & "  @  AccountEnumerator.Current")
            Resume Next
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        On Error GoTo [Catch]

        If m_Accounts Is Nothing Then Return False

        If m_TotCount <> UBound(m_Accounts) Then
            Throw New InvalidOperationException("Collection has changed during enumeration.")
        End If

        ' The position is raised before each test, so from 0 a three-element array examines
        ' indexes 1 and 2 and stops at the first one that qualifies. Once the top index is passed,
        ' the loop ends and MoveNext returns False.
        While (m_Position < m_TotCount)
            m_Position += 1
            ' Empty slots are skipped without calling IsInterface or reading Disabled.
            If m_Accounts(m_Position) Is Nothing Then
            ElseIf AccountManagementGlobal.IsInterface(m_Accounts(m_Position), m_Interface) Then
                If Not m_Accounts(m_Position).Disabled Then Return True
            End If
        End While

        Return False

        Exit Function
[Catch]:
         DealError(Err.Description & "  @  AccountEnumerator.MoveNext")
        Resume Next
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        On Error GoTo [Catch]

        ' Back to 0, so the next MoveNext starts scanning again from index 1.
        m_Position = 0

        Exit Sub
[Catch]:
         DealError(Err.Description & "  @  AccountEnumerator.Reset")
        Resume Next
    End Sub
End Class
