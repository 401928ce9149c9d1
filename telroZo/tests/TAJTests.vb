' ToTaj11 groups nine digits as "ddd ddd ddd" and returns anything else unchanged, or "" for
' Nothing. TAJCheckCDV accepts nine digits, spaced or not, whose check digit matches.
Imports telroZo.Nucleus.Common.DataModel
Imports Xunit

Public Class TAJTests

    <Fact>
    Public Sub TAJRules()
        ' 111 111 110: 1*3+1*7 four times gives 40, so the check digit is 0.
        Assert.Equal("111 111 110", Base.TAJ.ToTaj11("111111110"))
        Assert.Equal("111 111 110", Base.TAJ.ToTaj11("111 111 110"))
        Assert.Equal("12345", Base.TAJ.ToTaj11("12345"))
        Assert.Equal("", Base.TAJ.ToTaj11(Nothing))
        Assert.True(Person.TAJCheckCDV("111111110", False))
        Assert.True(Person.TAJCheckCDV("111 111 110", False))
        ' 1*3+2*7+3*3+4*7+5*3+6*7+7*3+8*7 = 188, and its last digit 8 is the check digit.
        Assert.True(Person.TAJCheckCDV("123456788", False))
        Assert.False(Person.TAJCheckCDV("111111111", False))
        Assert.False(Person.TAJCheckCDV("11111111", False))
        Assert.False(Person.TAJCheckCDV("11111111x", False))
        Assert.False(Person.TAJCheckCDV("111-111-110", False))
        Assert.False(Person.TAJCheckCDV(Nothing, False))
    End Sub

End Class
