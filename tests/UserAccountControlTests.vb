Imports Xunit

Public Class UserAccountControlTests
    <Fact>
    Public Sub ValueToFlagsAndBackDropsUnmappedBits()
        Dim Users As New Users
        ' 514 is 512 plus 2, so NormalAccount and AccountDisable are expected to be set and Script
        ' clear.
        Dim Flags As UserAccountControl = Users.GetUserAccountControl(514)
        Assert.True(Flags.NormalAccount)
        Assert.True(Flags.AccountDisable)
        Assert.False(Flags.Script)
        Assert.Equal(514, Users.SetUserAccountControl(Flags))
        ' Only 512 survives this round trip, so bits 64 and 33554432 are expected to have no flag.
        Assert.Equal(512, Users.SetUserAccountControl(Users.GetUserAccountControl(512 Or 64 Or 33554432)))
    End Sub
End Class
