' Checks CommonLogic's hex helpers and checksum on fixed inputs. Parallel test runs are switched
' off for the assembly because the box tests share the module-level memories of D2XX_Unit_NET and
' Xdimax.Sub20.
Imports HardwareCommLibrary
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CommonLogicTests

    <Fact>
    Public Sub HexToASCIITakesPairsAndIgnoresAnOddTrailingDigit()
        Assert.Equal("AB", CommonLogic.HexToASCII("4142"))
        Assert.Equal("AB", CommonLogic.HexToASCII("41424"))
    End Sub

    <Fact>
    Public Sub HexStringToByteArrayStripsSpacesAndRejectsAnOddLength()
        Assert.Equal(New Byte() {10, 27}, CommonLogic.HexStringToByteArray("0A 1B"))
        Assert.Throws(Of FormatException)(Function() CommonLogic.HexStringToByteArray("0A1"))
    End Sub

    <Fact>
    Public Sub GetChecksumTakesSpacedAndUnspacedHex()
        Assert.Equal("CC", CommonLogic.GetChecksum("FF01CC", "00", "03"))
        Assert.Equal("CC", CommonLogic.GetChecksum("FF 01 CC", "00", "03"))
    End Sub

    <Fact>
    Public Sub GetChecksumKeepsTheLowByteAndExcludesTheEnd()
        ' The end index is excluded: FF plus 01 is &H100, and its low byte gives 00. Starting at
        ' index 1 instead, 01 plus CC gives CD.
        Assert.Equal("00", CommonLogic.GetChecksum("FF 01 CC", "00", "02"))
        Assert.Equal("CD", CommonLogic.GetChecksum("FF 01 CC", "01", "03"))
    End Sub

End Class
