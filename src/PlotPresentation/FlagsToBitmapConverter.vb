Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Namespace PlotPresentation

    Friend NotInheritable Class FlagsToBitmapConverter
        Implements IMultiValueConverter

        <DllImport("gdi32", EntryPoint:="DeleteObject")>
        Private Shared Function DeleteObject(hObject As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Expects at least four values, each convertible to Boolean, in the order TableLayout
        ''' takes them.
        ''' </summary>
        Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim image As System.Drawing.Bitmap = FrameImageRenderer.Render(New TableLayout(CBool(values(0)), CBool(values(1)), CBool(values(2)), CBool(values(3))))
            Dim hBitmap As IntPtr = image.GetHbitmap()
            image.Dispose()
            ' GetHbitmap hands back a GDI handle that the caller owns. The pixels are copied into
            ' the BitmapSource first, then the handle is deleted; with the drawn bitmap disposed
            ' above, a conversion leaves no GDI object behind.
            Dim source As BitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, System.Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
            DeleteObject(hBitmap)
            Return source
        End Function

        Public Function ConvertBack(value As Object, targetTypes As Type(), parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
