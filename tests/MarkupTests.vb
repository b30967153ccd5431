' ルビと傍点の規則（Inners.DoRuby, Inners.DoStrong）
Public Class MarkupTests

    <Fact>
    Public Sub RubyMarksEachPairAndLeavesUnclosedOnes()
        ' The base text cannot contain ●, so each ● starts its own match and both pairs on the
        ' line convert.
        Assert.Equal("<ruby>漢字<rt>かんじ</rt></ruby>と<ruby>仮名<rt>かな</rt></ruby>", Global.Ariel.Inners.DoRuby("●漢字≪かんじ≫と●仮名≪かな≫"))
        Assert.Equal("●漢字だけ", Global.Ariel.Inners.DoRuby("●漢字だけ"))
        Assert.Equal("漢字≪かんじ≫", Global.Ariel.Inners.DoRuby("漢字≪かんじ≫"))
        ' Without its closing ≫ the reading never matches, so the line comes back unchanged.
        Assert.Equal("●漢字≪かんじ", Global.Ariel.Inners.DoRuby("●漢字≪かんじ"))
        Assert.Equal("≪≪強調≫≫", Global.Ariel.Inners.DoRuby("≪≪強調≫≫"))
    End Sub

    <Fact>
    Public Sub StrongMarksBothKindsAndLeavesUnclosedOnes()
        Assert.Equal("<strong class=""sesame"">一</strong>と<strong class=""filled"">二</strong>と<strong class=""sesame"">三</strong>", Global.Ariel.Inners.DoStrong("≪≪一≫≫と《《二》》と≪≪三≫≫"))
        Assert.Equal("≪≪開いたまま", Global.Ariel.Inners.DoStrong("≪≪開いたまま"))
        ' A single closing 》 never completes 《《…》》, so nothing is replaced.
        Assert.Equal("《《開いたまま》", Global.Ariel.Inners.DoStrong("《《開いたまま》"))
    End Sub

    <Fact>
    Public Sub RubyThenStrongOnOneLine()
        ' Ruby runs first here; ≪≪大事≫≫ has no ●, so DoRuby leaves it for DoStrong.
        Dim s As String = Global.Ariel.Inners.DoStrong(Global.Ariel.Inners.DoRuby("●漢字≪かんじ≫は≪≪大事≫≫"))
        Assert.Equal("<ruby>漢字<rt>かんじ</rt></ruby>は<strong class=""sesame"">大事</strong>", s)
    End Sub
End Class
