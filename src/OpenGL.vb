Imports Tao.FreeGlut
Imports Tao.Platform.Windows

''' <summary>
''' The control's OpenGL rendering context on a window's device context.
''' </summary>
Public Class OpenGL
    Private hRC As IntPtr
    Private Shared mvar_GlutIniciado As Boolean

    ''' <summary>
    ''' Makes a new context current on hDC, so its viewport takes the window's present size. GLUT is
    ''' started once per process: its bitmap fonts need it, and a second glutInit ends the process.
    ''' </summary>
    Public Sub EnableOpenGL(ByVal hDC As IntPtr)
        Dim pfd As New Gdi.PIXELFORMATDESCRIPTOR
        EliminarOpenGL()
        pfd.nSize = CShort(Runtime.InteropServices.Marshal.SizeOf(pfd))
        pfd.nVersion = 1
        pfd.dwFlags = Gdi.PFD_DRAW_TO_WINDOW Or Gdi.PFD_SUPPORT_OPENGL Or Gdi.PFD_DOUBLEBUFFER
        pfd.iPixelType = Gdi.PFD_TYPE_RGBA
        pfd.cColorBits = 24
        Gdi.SetPixelFormat(hDC, Gdi.ChoosePixelFormat(hDC, pfd), pfd)
        hRC = Wgl.wglCreateContext(hDC)
        Wgl.wglMakeCurrent(hDC, hRC)
        If Not mvar_GlutIniciado Then
            Glut.glutInit()
            mvar_GlutIniciado = True
        End If
    End Sub

    Public Sub EliminarOpenGL()
        If hRC <> IntPtr.Zero Then
            Wgl.wglMakeCurrent(IntPtr.Zero, IntPtr.Zero)
            Wgl.wglDeleteContext(hRC)
            hRC = IntPtr.Zero
        End If
    End Sub
End Class
