' Stand-in for Windows' user32, gdi32 and wgl calls (Tao.Platform.Windows), which don't exist here:
' it lets WELTEZO.Mapa draw through GLX on X11 (Xvfb and Mesa). A window's device context is the
' window itself, the pixel format is a GLX visual and a wgl context is a GLX context.
Imports System.Runtime.InteropServices
Imports Tao.Platform.X11

Namespace Tao.Platform.Windows

    Public NotInheritable Class User
        ''' <summary>
        ''' Under Mono, Control.Handle is the X window id: it serves as the device context.
        ''' </summary>
        Public Shared Function GetDC(ByVal windowHandle As IntPtr) As IntPtr
            Return windowHandle
        End Function

        ''' <summary>
        ''' The window is its own device context: there is nothing to give back.
        ''' </summary>
        Public Shared Function ReleaseDC(ByVal windowHandle As IntPtr, ByVal deviceContext As IntPtr) As Integer
            Return 1
        End Function
    End Class

    Public NotInheritable Class Gdi
        Public Const PFD_TYPE_RGBA As Integer = 0
        Public Const PFD_DOUBLEBUFFER As Integer = 1
        Public Const PFD_DRAW_TO_WINDOW As Integer = 4
        Public Const PFD_SUPPORT_OPENGL As Integer = 32

        Public Structure PIXELFORMATDESCRIPTOR
            Public nSize As Short
            Public nVersion As Short
            Public dwFlags As Integer
            Public iPixelType As Byte
            Public cColorBits As Byte
        End Structure

        Friend Shared Display As IntPtr
        Friend Shared Visual As IntPtr

        <DllImport("libX11.so.6")>
        Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
        End Function

        <DllImport("libX11.so.6")>
        Private Shared Function XDefaultScreen(ByVal display As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Picks an RGBA GLX visual, double-buffered when the descriptor asks for it; 0 when there
        ''' is none.
        ''' </summary>
        Public Shared Function ChoosePixelFormat(ByVal deviceContext As IntPtr, ByRef pfd As PIXELFORMATDESCRIPTOR) As Integer
            If Display = IntPtr.Zero Then Display = XOpenDisplay(IntPtr.Zero)
            Dim Atributos As New List(Of Integer) From {Glx.GLX_RGBA}
            If (pfd.dwFlags And PFD_DOUBLEBUFFER) <> 0 Then Atributos.Add(Glx.GLX_DOUBLEBUFFER)
            Atributos.Add(0)
            Visual = Glx.glXChooseVisual(Display, XDefaultScreen(Display), Atributos.ToArray())
            Return If(Visual = IntPtr.Zero, 0, 1)
        End Function

        Public Shared Function SetPixelFormat(ByVal deviceContext As IntPtr, ByVal pixelFormat As Integer, ByRef pfd As PIXELFORMATDESCRIPTOR) As Boolean
            Return pixelFormat <> 0
        End Function

        Public Shared Function SwapBuffers(ByVal deviceContext As IntPtr) As Boolean
            Glx.glXSwapBuffers(Display, deviceContext)
            Return True
        End Function
    End Class

    Public NotInheritable Class Wgl
        Private Shared mvarFuentes As Boolean

        <DllImport("libdl.so.2")>
        Private Shared Function dlopen(ByVal file As String, ByVal mode As Integer) As IntPtr
        End Function

        <DllImport("libdl.so.2")>
        Private Shared Function dlsym(ByVal handle As IntPtr, ByVal name As String) As IntPtr
        End Function

        ''' <summary>
        ''' Makes a GLX context on the chosen visual. The first time, GLUT's Helvetica 12 font is
        ''' pointed at its symbol in libglut, as Linux freeglut takes fonts by address.
        ''' </summary>
        Public Shared Function wglCreateContext(ByVal hDc As IntPtr) As IntPtr
            If Not mvarFuentes Then
                Dim Fuente As IntPtr = dlsym(dlopen("libglut.so.3.12", 2), "glutBitmapHelvetica12")
                GetType(Tao.FreeGlut.Glut).GetField("GLUT_BITMAP_HELVETICA_12").SetValue(Nothing, Fuente)
                mvarFuentes = True
            End If
            Return Glx.glXCreateContext(Gdi.Display, Gdi.Visual, IntPtr.Zero, True)
        End Function

        Public Shared Function wglMakeCurrent(ByVal hDc As IntPtr, ByVal newContext As IntPtr) As Boolean
            Return Glx.glXMakeCurrent(Gdi.Display, hDc, newContext)
        End Function

        Public Shared Function wglDeleteContext(ByVal oldContext As IntPtr) As Boolean
            Glx.glXDestroyContext(Gdi.Display, oldContext)
            Return True
        End Function
    End Class

End Namespace
