' Stores images as binary column values through OleDb UPDATE commands and builds fixed-height BMP
' thumbnails from either an image file or image bytes. WriteImage accepts a file path or a byte
' array. CreateThumbnailBytes produces a byte array that can be passed to WriteImage's byte
' overload. Both pairs report failures in a message box instead of throwing, so callers get no
' exception.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing

Public Class cDBImage

    Public Shared Sub WriteImage(ByVal ImagePath As String, ByVal Conn As OleDbConnection, _
        ByVal TableName As String, ByVal IDFieldName As String, ByVal IDFieldValue As Integer, _
        ByVal ImageFieldName As String)

        Try
            ' The row is chosen by an integer key, so at most the rows whose key equals
            ' IDFieldValue are updated.
            Dim stmSQL As String = "UPDATE " & TableName + " SET " + ImageFieldName + "=@BLOBData WHERE " + _
                IDFieldName + "=" & IDFieldValue

            Dim objCmd As OleDbCommand = New OleDbCommand(stmSQL, Conn)

            ' create a new file stream object
            Dim stream As New System.IO.FileStream(ImagePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            ' allocate memory for bytes
            Dim image(stream.Length - 1) As Byte
            stream.Read(image, 0, image.Length)
            stream.Close()

            ' OleDb binds parameters by position, so this one parameter fills the single
            ' placeholder. Its size is set to the byte count.
            Dim RdrImage As New OleDbParameter("@BLOBData", OleDbType.VarBinary, image.Length, _
                ParameterDirection.Input, False, 0, 0, Nothing, DataRowVersion.Current, image)
            objCmd.Parameters.Add(RdrImage)

            objCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Errors are shown to the user and swallowed; no value reports whether the update
            ' happened.
            System.Windows.MessageBox.Show(ex.Message)
        End Try

    End Sub

    Public Shared Sub WriteImage(ByVal ImageBytes() As Byte, ByVal Conn As OleDbConnection, _
            ByVal TableName As String, ByVal IDFieldName As String, ByVal IDFieldValue As Integer, _
            ByVal ImageFieldName As String)

        Try
            Dim stmSQL As String = "UPDATE " & TableName + " SET " + ImageFieldName + "=[@BLOBData] WHERE " + _
                IDFieldName + "=" & IDFieldValue

            Dim objCmd As OleDbCommand = New OleDbCommand(stmSQL, Conn)

            ' This constructor infers the parameter type from the byte array value.
            objCmd.Parameters.Add(New OleDbParameter("@BLOBData", ImageBytes))

            objCmd.ExecuteNonQuery()
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.Message)
        End Try

    End Sub


    Public Shared Function CreateThumbnailBytes(ByVal BitmapPath As String, Optional ByVal Height As Integer = 100) As Byte()

        Dim TotBitmap As Bitmap
        Dim TotImage As Image

        Try
            ' The second argument turns on colour management while loading the file.
            TotBitmap = New Bitmap(BitmapPath, True)
            Dim decHeight As Single
            Dim intWidth As Integer
            intWidth = TotBitmap.Width
            ' Width comes from the aspect ratio: a 400x300 image gives 0.75, and a Height of 100
            ' gives 100 / 0.75 = 133.33, stored as 133.
            decHeight = TotBitmap.Height / TotBitmap.Width
            Dim intHeight As Integer
            intHeight = Height
            intWidth = intHeight / decHeight

            TotBitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
            TotBitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
            TotImage = TotBitmap.GetThumbnailImage(intWidth, intHeight, _
                New Image.GetThumbnailImageAbort(AddressOf ThumbNailAbort), IntPtr.Zero)
        Catch E As Exception
            ' The source method name comes from the exception's TargetSite.
            MsgBox("Project Name: FENVALIX." & ControlChars.CrLf _
                & "Source: " & E.TargetSite.ReflectedType.Name & "." & (E.TargetSite.Name) & ControlChars.CrLf _
                & "Description: Can't complete the Thumbnail image" & ControlChars.CrLf & E.Message, _
                MsgBoxStyle.Critical, "Error")
            ' Callers receive Nothing on any failure and must check for it.
            Return Nothing
        End Try

        Dim stream As New System.IO.MemoryStream()
        ' The output is always BMP, whatever format the source had.
        TotImage.Save(stream, System.Drawing.Imaging.ImageFormat.Bmp)
        ' allocate memory for bytes
        Dim ThumbImageBytes(stream.Length - 1) As Byte

        ' The array returned is the one from ToArray, holding the whole stream.
        ThumbImageBytes = stream.ToArray()

        ' Disposing the bitmap releases its GDI+ handle and the lock it holds on the source file.
        TotBitmap.Dispose()
        TotBitmap = Nothing
        TotImage.Dispose()
        TotImage = Nothing

        Return ThumbImageBytes
    End Function

    Public Shared Function CreateThumbnailBytes(ByVal BitmapBytes() As Byte, Optional ByVal Height As Integer = 100) As Byte()

        Dim TotBitmap As Bitmap
        Dim TotImage As Image

        Try
            ' The image is copied into a new Bitmap because an image loaded from a stream depends
            ' on that stream, so the copy outlives the Using block.
            Using SrcImage As Image = Bitmap.FromStream(New System.IO.MemoryStream(BitmapBytes))
                TotBitmap = New Bitmap(SrcImage)
            End Using
            Dim decHeight As Single
            Dim intWidth As Integer
            intWidth = TotBitmap.Width
            decHeight = TotBitmap.Height / TotBitmap.Width
            Dim intHeight As Integer
            intHeight = Height
            intWidth = intHeight / decHeight

            TotImage = TotBitmap.GetThumbnailImage(intWidth, intHeight, _
                New Image.GetThumbnailImageAbort(AddressOf ThumbNailAbort), IntPtr.Zero)
        Catch E As Exception
            MsgBox("Project Name: FENVALIX." & ControlChars.CrLf _
                & "Source: " & E.TargetSite.ReflectedType.Name & "." & (E.TargetSite.Name) & ControlChars.CrLf _
                & "Description: Can't complete the Thumbnail image" & ControlChars.CrLf & E.Message, _
                MsgBoxStyle.Critical, "Error")
            Return Nothing
        End Try

        Dim stream As New System.IO.MemoryStream()

        TotImage.Save(stream, System.Drawing.Imaging.ImageFormat.Bmp)
        ' allocate memory for bytes
        Dim ThumbImageBytes(stream.Length - 1) As Byte

        ThumbImageBytes = stream.ToArray()

        TotBitmap.Dispose()
        TotBitmap = Nothing
        TotImage.Dispose()
        TotImage = Nothing

        Return ThumbImageBytes
    End Function

    ''' <summary>
    ''' Returning False never asks GetThumbnailImage to stop early.
    ''' </summary>
    Private Shared Function ThumbNailAbort() As Boolean
        ' this method is here to show how to build this method if you need it
        Return False
    End Function

End Class
