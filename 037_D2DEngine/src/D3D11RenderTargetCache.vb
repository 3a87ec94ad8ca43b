' Pools render targets by size and pixel format and lends them out with a reference count.
' Borrowers call GetRenderTarget, then ReturnRenderTarget once for each get. The last return
' disposes the target and drops it from the pool.
Imports GraphicsEngine

Friend Class D3D11RenderTargetCache
    Inherits GraphicsBase
    Private m_RenderTargets As New List(Of D3D11RenderTarget)
    Private m_DContext As D3D11Context
    Private m_Quality As GraphicsQuality
    Public Sub New(ByVal ctx As D3D11Context, ByVal quality As GraphicsQuality)
        m_DContext = ctx
        m_Quality = quality
    End Sub
    ''' <summary>
    ''' Linear search for an exact size and format match. A new target is created non-proxy, with
    ''' the cache's quality and no alpha, so it is the real drawing target rather than another
    ''' proxy.
    ''' </summary>
    Friend Function GetRenderTarget(ByVal sz As GraphicsSize, ByVal p As GraphicsPixelFormat) As D3D11RenderTarget
        Dim m As D3D11RenderTarget = Nothing
        For Each r In m_RenderTargets
            If r.Surface.Size = sz And r.Surface.Properties.PixelFormat = p Then
                m = r
                Exit For
            End If
        Next
        If m Is Nothing Then
            Dim rtp As GraphicsRenderTargetProperties = New GraphicsRenderTargetProperties
            rtp.Quality = m_Quality
            rtp.PixelFormat = p
            rtp.Size = sz
            rtp.AlphaType = GraphicsAlphaType.None
            m = m_DContext.CreateRenderTargetInternal(rtp, False)
            m_RenderTargets.Add(m)
        End If
        m.ReferenceCount += 1
        Return m
    End Function

    Friend Sub ReturnRenderTarget(ByVal rt As D3D11RenderTarget)

        rt.ReferenceCount -= 1
        If rt.ReferenceCount <= 0 Then
            rt.Dispose()
            m_RenderTargets.Remove(rt)
        End If
    End Sub
    ''' <summary>
    ''' Disposes every pooled target whatever its reference count.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_RenderTargets IsNot Nothing Then
            For Each r In m_RenderTargets
                r.Dispose()
            Next
            m_RenderTargets.Clear()
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
