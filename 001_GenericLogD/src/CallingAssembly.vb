Imports System.IO
Imports System.Reflection

''' <summary>
''' The assembly that called into the log library: the first caller on the stack outside
''' Generic.LogD. Its folder is where the log folder goes.
''' </summary>
Friend Class CallingAssembly

    Private m_oAssembly As Assembly

    Friend Sub New()
        Dim oThisAssembly As Assembly = Assembly.GetExecutingAssembly()

        For Each oFrame As StackFrame In New StackTrace().GetFrames()
            m_oAssembly = oFrame.GetMethod().Module.Assembly
            If m_oAssembly IsNot oThisAssembly Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Folder of the calling assembly
    ''' </summary>
    Friend ReadOnly Property Directory() As String
        Get
            Return Path.GetDirectoryName(m_oAssembly.Location)
        End Get
    End Property

End Class
