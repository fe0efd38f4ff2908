''' <summary>
''' Checks that two CSemaphore objects with one name exclude each other until Unlock, while the
''' holder can lock again.
''' </summary>
Public Class CSemaphoreTests
    <Fact>
    Public Sub SecondHolderWaitsUntilUnlock()
        Dim holder_obj As New CSemaphore("PredatorCA.Tests.Lock", 200)
        Dim other_obj As New CSemaphore("PredatorCA.Tests.Lock", 200)
        Assert.True(holder_obj.Lock())
        Assert.False(other_obj.Lock())
        Assert.True(holder_obj.Lock())
        holder_obj.Unlock()
        Assert.True(other_obj.Lock())
        other_obj.Unlock()
    End Sub
End Class
