Imports Microsoft
Imports System
Imports System.IO
Imports System.Collections
Imports System.Drawing
Imports System.Reflection

''' <summary>
''' A class to handle bitmap stuff
''' Save things into a file, load from a resource, etc.
''' </summary>
public Class BitmapHandler
    Implements IDisposable

    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    Private files As ArrayList

    'Constructor just creates the arraylist
    Public Sub New()

        files = new ArrayList()

    End Sub

    'When this object goes out of scope, clean up the temp files
    public overloads Sub Dispose() Implements IDisposable.Dispose
        ' Deletes every tracked temp file, so paths returned earlier stop being valid after
        ' Dispose.
        CleanFiles()
    End Sub

    'Create a bitmap in the resource bundle from a resource
    Public Overloads Function CreateFileFromResourceBitmap(bitmapName As String) As String

        ' GetTempFileName already creates an empty file on disk, before the resource is read.
        Dim filename As String = Path.GetTempFileName()

        Dim assembly As Reflection.Assembly =
         System.Reflection.Assembly.GetAssembly(Me.GetType)

        Dim str As System.IO.Stream =
         assembly.GetManifestResourceStream(bitmapName)

        Dim image As Bitmap = Nothing

        Try
            image = New Bitmap(str)
            image.Save(filename)
            CreateFileFromResourceBitmap = filename
            ' Only files that saved without error are tracked, so only those are deleted on
            ' Dispose. The file of a failed read or save is deleted at once.
            files.Add(filename)
        Catch ex As Exception
            ' A failed save returns an empty string instead of throwing, so callers must check for
            ' "".
            CreateFileFromResourceBitmap = ""
            File.Delete(filename)
        Finally
            If Not IsNothing(image) Then image.Dispose()
            assembly = Nothing
            str.Close()
            str = Nothing
        End Try

    End Function

    'Create a bitmap in the resource bundle from a .net bitmap object
    Public Overloads Function CreateFileFromResourceBitmap(Image As Bitmap) As String

        Dim filename As String = Path.GetTempFileName()

        Try
            Image.Save(filename)
            CreateFileFromResourceBitmap = filename
            files.Add(filename)
        Catch ex As Exception
            CreateFileFromResourceBitmap = ""
            File.Delete(filename)
        Finally
        End Try

    End Function

    'Create a .net bitmap from a file in the resource bundle
    Public Function CreateBitmapFromResource(ResourceBitmapName As String) As Bitmap

        Dim assembly As  System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(Me.GetType)

        Dim str As System.IO.Stream = assembly.GetManifestResourceStream(ResourceBitmapName)

        ' A bitmap read from a stream needs the stream for its whole life, so a copy that does not
        ' is returned and the stream can be closed.
        Dim Source As New Bitmap(str)
        CreateBitmapFromResource = New Bitmap(Source)
        Source.Dispose()

        assembly = Nothing
        str.Close()
        str = Nothing

    End Function

    'Empty the files collection (releases lock on files)
    Public Function CleanFiles() As Boolean
        ' The head entry is removed whether or not the delete succeeds, so a locked file cannot
        ' stall the loop; such a file stays on disk.
        While (files.Count > 0)
            Try
                Dim name As String = CType(files(0), String)
                File.Delete(name)
                files.RemoveAt(0)
            Catch ex As Exception
                files.RemoveAt(0)
            End Try
        End While

    End Function

End Class
