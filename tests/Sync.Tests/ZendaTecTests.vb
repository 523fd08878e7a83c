Imports ZendaTec

Public Class ZendaTecTests
    <Fact>
    Public Sub MoveStatusSplitsAReplyBySizeUntilEndOfReply()
        Dim Pkg As New MFTFileStatusPkg With {.RequestId = Guid.NewGuid, .Flags = MFTFileStatusPkg.MFTFileStatusPkg_Flags.StartOfReply,
            .FileItems = Enumerable.Range(0, 5).Select(Function(i) New MFTFileStatus With {.FileName = "f" & i & ".txt"}).ToList()}
        ' Each file counts 138 bytes and a piece's header 36, so 320 bytes carry two files.
        Dim Pieces As New List(Of MFTFileStatusPkg)
        ' Each call moves items out of Pkg into a new piece; the count guard stops the loop after
        ' eleven pieces if EndOfReply never appears.
        Do
            Pieces.Add(Pkg.MoveStatus(320))
        Loop Until (Pieces.Last.Flags And MFTFileStatusPkg.MFTFileStatusPkg_Flags.EndOfReply) <> 0 OrElse Pieces.Count > 10
        ' Two files take 36 + 2 × 138 = 312 bytes, within 320, while a third would make 450, so
        ' five files split 2, 2, 1.
        Assert.Equal({2, 2, 1}, Pieces.Select(Function(p) p.FileItems.Count).ToArray())
        Assert.Equal(Enumerable.Range(0, 5).Select(Function(i) "f" & i & ".txt"), Pieces.SelectMany(Function(p) p.FileItems).Select(Function(f) f.FileName))
        Assert.All(Pieces, Sub(p) Assert.Equal(Pkg.RequestId, p.RequestId))
        ' StartOfReply stays only on the first piece, and EndOfReply is set only on the last.
        Assert.Equal(MFTFileStatusPkg.MFTFileStatusPkg_Flags.StartOfReply, Pieces(0).Flags)
        Assert.Equal(MFTFileStatusPkg.MFTFileStatusPkg_Flags.None, Pieces(1).Flags)
        Assert.Equal(MFTFileStatusPkg.MFTFileStatusPkg_Flags.EndOfReply, Pieces(2).Flags)
        ' Moving every item leaves the source package without a list.
        Assert.Null(Pkg.FileItems)

        ' A file whose record alone needs more than the budget left after the header goes alone in its piece.
        Dim Wide As New MFTFileStatusPkg With {.FileItems = {New MFTFileStatus With {.FileName = New String("x"c, 100)}, New MFTFileStatus With {.FileName = "f.txt"}}.ToList()}
        Pieces.Clear()
        Do
            Pieces.Add(Wide.MoveStatus(320))
        Loop Until (Pieces.Last.Flags And MFTFileStatusPkg.MFTFileStatusPkg_Flags.EndOfReply) <> 0 OrElse Pieces.Count > 10
        ' The long record fills the first piece by itself, and the short one follows in a second
        ' piece that ends the reply.
        Assert.Equal({1, 1}, Pieces.Select(Function(p) p.FileItems.Count).ToArray())
    End Sub
End Class
