''' <summary>
''' Wraps two user32 calls: one moves and resizes a window by its handle, the other fills a
''' rectangle with the desktop work area. The rectangle's four integer fields must stay in this
''' order, because the native call writes them by layout.
''' </summary>
Module basHWindow

    Private Declare Function MoveWindow Lib "user32" (ByVal hwnd As Integer, _
                                                      ByVal x As Integer, _
                                                      ByVal y As Integer, _
                                                      ByVal nWidth As Integer, _
                                                      ByVal nHeight As Integer, _
                                                      ByVal bRepaint As Integer) As Integer

    Private Declare Function SystemParametersInfo Lib "user32" (ByVal uiAction As Integer,
                                                                ByVal uiParam As Integer,
                                                                ByRef pvParam As RectParamSPI,
                                                                ByVal fWinIni As Integer) As Integer

    ''' <summary>
    ''' Action code that asks SystemParametersInfo for the work area, the screen space not covered
    ''' by taskbars.
    ''' </summary>
    Private Const SPI_GETWORKAREA As Integer = 48

    Public Structure RectParamSPI
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    Function SetMoveWindow(ByRef hwnd As Integer, _
                        ByRef ox As Integer, _
                        ByRef oy As Integer, _
                        ByRef wx As Integer, _
                        ByRef wy As Integer) As Integer

        ' True converts to a nonzero Integer, so the window is repainted after the move.
        Return MoveWindow(hwnd, ox, oy, wx, wy, True)
    End Function

    Function GetWorkArea(ByRef lpRect As RectParamSPI) As Integer
        ' False becomes 0 for uiParam, and fWinIni 0 changes no stored settings; a nonzero return
        ' means lpRect was filled.
        Return SystemParametersInfo(SPI_GETWORKAREA, False, lpRect, 0)

    End Function
End Module
