''' <summary>
''' a browserform should implement the methods of this interface
''' </summary>
''' <remarks></remarks>
Public Interface IBrowserForm

    ''' <summary>
    ''' Raised every time the data in the browser window changed and is readable
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event OnDataReady(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Raised if the browser window gets closed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event OnClose(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Navigate to a url
    ''' </summary>
    ''' <param name="url">url to navigate to</param>
    ''' <remarks></remarks>
    Sub Navigate(ByVal url As System.Uri)


End Interface
