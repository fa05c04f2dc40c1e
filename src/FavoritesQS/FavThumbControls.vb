Imports System.Reflection

Namespace FavoritesQS

    Partial Public Class FavThumbControls

        ''' <summary>
        ''' Creates the fifteen thumbnails as Cypher HoverImages, in rows of five from startPoint,
        ''' and adds them to the container. Each is named "FavThumb" and its index in FavThumbs,
        ''' which is also its Tag.
        ''' </summary>
        Public Shared Sub AddControls(favThumbContainer As Control, startPoint As System.Drawing.Point)
            Dim hoverImageType As Type = Assembly.LoadFrom(WS.Startup.CoreSTR & "\Cypher.dll").GetType("Cypher.Pelronor.Controls.HoverImage")

            FavThumbSize = New Size(115, 65)
            FavThumbNo = FavQuickSelect.FavMaxFavoriteCapacity
            FavThumbsPerRow = 5
            FavStartingPoint = startPoint.X
            FavThumbLocation = startPoint

            ReDim FavThumbs(FavThumbNo - 1)
            For i As Integer = 0 To FavThumbNo - 1
                FavThumbs(i) = hoverImageType.InvokeMember("New()", BindingFlags.CreateInstance, Type.DefaultBinder, "", New Object() {})
                With CType(FavThumbs(i), PictureBox)
                    .BorderStyle = BorderStyle.None
                    .BackColor = Color.Transparent
                    .Name = "FavThumb" & i
                    .Tag = i
                    .Size = FavThumbSize
                    .Location = FavThumbLocation
                End With

                ' Five to a row, 15 px apart; three rows fit the expanded balloon.
                If (i + 1) Mod FavThumbsPerRow = 0 Then
                    FavThumbLocation = New Point(FavStartingPoint, FavThumbLocation.Y + FavThumbSize.Height + 10)
                Else
                    FavThumbLocation.X += FavThumbSize.Width + 15
                End If
            Next

            favThumbContainer.Controls.AddRange(FavThumbs.Cast(Of Control).ToArray())
        End Sub

    End Class

End Namespace
