Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Disegna a runtime l'icona della tray con le due frecce del rilevamento
''' dati: quella a sinistra, rivolta in basso, segnala la ricezione, quella a
''' destra, rivolta in alto, l'invio. La freccia accesa e' verde per la
''' ricezione e arancio per l'invio; quella spenta resta grigia.
''' </summary>
Public Module IconaAttivita

    ' Verde per la ricezione, arancio per l'invio, grigio per la freccia spenta.
    Public ReadOnly ColoreRicezione As Color = Color.FromArgb(0, 170, 70)
    Public ReadOnly ColoreInvio As Color = Color.FromArgb(235, 110, 0)
    Private ReadOnly ColoreSpento As Color = Color.FromArgb(150, 150, 150)

    <DllImport("user32.dll")>
    Private Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>Genera una icona quadrata per ognuno dei quattro stati.</summary>
    Public Function CreaIcone(lato As Integer) As Icon()
        ' The index is a bit mask: bit 0 lights reception and bit 1 lights sending. For example,
        ' icone(0) has both arrows grey, icone(2) only the orange one, and icone(3) both.
        Dim icone(3) As Icon
        For stato = 0 To 3
            Using combinata As New Bitmap(lato, lato, PixelFormat.Format32bppArgb)
                Using g = Graphics.FromImage(combinata)
                    DisegnaFrecce(g, lato, ricezione:=(stato And 1) <> 0, invio:=(stato And 2) <> 0)
                End Using
                ' Icon.FromHandle does not own the handle, so the clone is kept and the GDI handle
                ' is released right after. Without DestroyIcon, every call would leak four
                ' handles.
                Dim hIcon = combinata.GetHicon()
                Using temporanea = Icon.FromHandle(hIcon)
                    icone(stato) = DirectCast(temporanea.Clone(), Icon)
                End Using
                DestroyIcon(hIcon)
            End Using
        Next
        Return icone
    End Function

    ''' <summary>Disegna le due frecce su una tela quadrata.</summary>
    Public Sub DisegnaFrecce(g As Graphics, lato As Integer, ricezione As Boolean, invio As Boolean)
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' Shapes are laid out on a 16-unit grid scaled to lato. For example, lato 32 gives u = 2,
        ' so the reception shaft runs from x 5 to x 11.
        Dim u = lato / 16.0F

        ' Left arrow: shaft from y 1 to 8.5, tip at 14.8, pointing down.
        Using pennello As New SolidBrush(If(ricezione, ColoreRicezione, ColoreSpento))
            g.FillRectangle(pennello, 2.5F * u, 1.0F * u, 3.0F * u, 7.5F * u)
            g.FillPolygon(pennello, {New PointF(0.3F * u, 8.0F * u),
                                     New PointF(7.7F * u, 8.0F * u),
                                     New PointF(4.0F * u, 14.8F * u)})
        End Using

        ' Right arrow, mirrored: shaft from y 7.5 to 15, tip at 1.2, pointing up.
        Using pennello As New SolidBrush(If(invio, ColoreInvio, ColoreSpento))
            g.FillRectangle(pennello, 10.5F * u, 7.5F * u, 3.0F * u, 7.5F * u)
            g.FillPolygon(pennello, {New PointF(8.3F * u, 8.0F * u),
                                     New PointF(15.7F * u, 8.0F * u),
                                     New PointF(12.0F * u, 1.2F * u)})
        End Using
    End Sub

End Module
