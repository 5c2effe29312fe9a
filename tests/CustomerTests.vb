''' <summary>Jobs 1-7: register, load, change, look up, renumber, erase, lists, work classes.</summary>
Public Class CustomerTests
    Inherits KmfTest

    <Fact>
    Public Sub Job1_RegisterAndLoad()
        Register(100, 101, Sub()
                               kmf.mudtKMF(0).mstrKANA = "ｺｷｬｸ"
                               kmf.mudtKMF(0).mintTENPO = 3
                               kmf.mudtKMF(0).mdecURIZAN = 12.5D
                               kmf.mudtKMF(0).mstrPGMID = "TEST01"
                           End Sub)
        kmf.mobjcommDB.pfcGetSysdate()

        kmf.sub顧客_Clear_All()
        kmf.mudtKMF(0).mintKAISYA = 1
        kmf.mudtKMF(0).mlngCD = 100
        Assert.True(kmf.fnc顧客_get())
        With kmf.mudtKMF(0)
            Assert.Equal(101, .mlngCCD)
            Assert.Equal("顧客101", .mstrNM)
            Assert.Equal("ｺｷｬｸ", .mstrKANA)
            Assert.Equal(3, .mintTENPO)
            Assert.Equal(12.5D, .mdecURIZAN)
            Assert.Equal(" ", .mstrTEL)
            Assert.Equal(kmf.mobjcommDB.mintSYSDATE, .mintSETDATE)
            Assert.Equal(kmf.mobjcommDB.mintSYSDATE, .mintKOSDATE)
            Assert.Equal(0, .mintHENDATE)
        End With
        Assert.Equal("TEST01", CStr(Value("SELECT PGMID FROM KMF WHERE CD = 100")))

        kmf.sub顧客_Clear_All()
        kmf.mudtKMF(0).mintKAISYA = 1
        kmf.mudtKMF(0).mlngCCD = 101
        Assert.True(kmf.fnc顧客_get2())
        Assert.Equal(100, kmf.mudtKMF(0).mlngCD)
        Assert.Equal("顧客101", kmf.mudtKMF(0).mstrNM)
    End Sub

End Class
