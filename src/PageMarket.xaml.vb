''' <summary>
''' Lists market packs once the shared market index loader finishes and opens a pack's detail page
''' in the right pane on click. InitializedPage limits the loader hookup to the first Loaded, so
''' later visits keep the list already built. IndexFinished rebuilds the panel from MarketPackList
''' whenever the loader reports completion.
''' </summary>
Public Class PageMarket
    Inherits MyPageRight

    Private InitializedPage As Boolean
    Private Sub LoadedPage() Handles Me.Loaded
        If InitializedPage Then Exit Sub
        InitializedPage = True
        PageLoaderInit(Load, PanLoad, PanContent, Nothing, ModPackMarket.MarketIndexLoader, AddressOf IndexFinished)
    End Sub

    Private Sub IndexFinished()
        PanList.Children.Clear()
        For Each Pack In ModPackMarket.MarketPackList
            Dim Item As New MyListItem With {.Logo = "Pack", .Title = Pack.DisplayName, .Info = Pack.Description,
                .Header = Pack.Id & " @ " & Pack.Version & If(Pack.Author = "", "", "  ·  " & Pack.Author)}
            ' Each item's handler closes over its own Pack from this iteration.
            AddHandler Item.Click, Sub() OpenDetail(Pack)
            PanList.Children.Add(Item)
        Next
    End Sub

    ''' <summary>Shows the pack's detail page in the main window's right pane.</summary>
    Private Sub OpenDetail(Pack As ModPackMarket.MarketPack)
        FrmMain.PageChangeRight(New PageMarketDetail(Pack))
    End Sub
End Class
