Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Gives each test its own folder for database files, removed afterwards.
''' </summary>
Public MustInherit Class DatabaseTest
    Implements IDisposable

    Protected ReadOnly _folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sqlighter-" & Guid.NewGuid().ToString("N"))).FullName
    Protected ReadOnly _file As String = Path.Combine(_folder, "books.db")

    ''' <summary>
    ''' Runs the call while this thread holds the named mutex: the call must wait for it, finish once
    ''' it is released, and leave it free.
    ''' </summary>
    Protected Shared Sub AssertWaitsForMutex(name As String, callUnderTest As Action)
        Using held As New Mutex(True, name)
            Dim running As Task = Task.Run(callUnderTest)
            Assert.False(running.Wait(300))
            held.ReleaseMutex()
            Assert.True(running.Wait(10000))
            Assert.True(held.WaitOne(0))
            held.ReleaseMutex()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub
End Class
