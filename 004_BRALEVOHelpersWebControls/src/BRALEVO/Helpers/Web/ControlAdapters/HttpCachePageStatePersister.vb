Imports BRALEVO.Helpers.Web.Controls
Imports System.Web.UI
Imports System.Web

Namespace Global.BRALEVO.Helpers.Web.ControlAdapters
    ''' <summary>
    ''' Doing the heavy lifting of storing and retrieving 
    ''' data from the cache. To key the caches uniquely
    ''' per client we use a hidden input field on the page
    ''' that is rendered on the page get GUID value. That
    ''' way each user gets a unique cache. Note we also need
    ''' to assume that the client technically could turn off 
    ''' cookies and keep them disabled.
    ''' </summary>
    Public Class HttpCachePageStatePersister
        Inherits PageStatePersister

        Public Sub New(ByVal page As Page)
            MyBase.New(page)
        End Sub


        ''' <summary>
        ''' This method is either called by Save set the
        ''' cache or Load in order to get the cache
        ''' key. The ViewStateKey is not persisted and so 
        ''' needs to be written to the page into the ViewState
        ''' which uses __VIEWSTATE so that there no old value 
        ''' to get in the way - hence the use of _ViewStatePersistanceKey
        ''' </summary>
        Public ReadOnly Property ViewStateKey() As String
            Get
                Dim key As String = ""

                If Helpers.Core.ValueOrDefault(HttpContext.Current.Items("_ViewStatePersistanceKey"), "").ToString = "" Then
                    key = Helpers.Core.ValueOrDefault(Page.Request.Form("_ViewStatePersistanceKey"), "").ToString()

                    ' If no view state key exists for this user in the form of a
                    ' hidden field then generate it as a GUID and write it with the
                    ' Page.ClientScript.RegisterHiddenField() method
                    If key = "" Then
                        key = GenerateGUID()
                    End If
                    HttpContext.Current.Items("_ViewStatePersistanceKey") = key
                Else
                    key = HttpContext.Current.Items("_ViewStatePersistanceKey").ToString
                End If

                Return key

            End Get

        End Property


        ''' <summary>
        ''' Saves the view state to HttpRuntime.Cache.
        ''' </summary>
        ''' <Remarks>
        ''' I need to save to a page specific cache so that views stored in 
        ''' session across different windows don't get messed up. So the
        ''' view state is cross referenced with a unique view state key.
        ''' 
        ''' Notice page is an internal member of PageStatePersister. 
        ''' </Remarks>
        Public Overrides Sub Save()

            If Me.ViewState IsNot Nothing Or Me.ControlState IsNot Nothing Then


                Dim state As Pair = New Pair(Me.ViewState, Me.ControlState)

                Using stringWriter As New System.IO.StringWriter()
                    Dim formatter As New LosFormatter()

                    formatter.Serialize(stringWriter, state)

                    ' Caching has to expire sometime, so set the time out...
                    Dim timeOut As Double = Helpers.Core.ValueOrDefault(Helpers.Core.GetAppSetting("HttpCacheViewStateExpireInDays"), -999, DefaultOnInvalidDataType:=True)

                    ' Save the viewstate to HttpRuntime.Cache...
                    ' Remember each windows is a session so handling them in the
                    ' same shared cache has to be keyed for each window.
                    ' We use the ViewStateKey stored in __ViewStatePersistanceKey
                    If System.Web.HttpContext.Current.Cache(CacheKey) Is Nothing Then
                        If timeOut = -999 Then
                            System.Web.HttpContext.Current.Cache.Add(CacheKey, _
                                stringWriter.ToString(), _
                                Nothing, _
                                DateTime.MaxValue, _
                                New TimeSpan(2, 0, 0, 0), _
                                System.Web.Caching.CacheItemPriority.Low, _
                                Nothing)
                        Else
                            System.Web.HttpContext.Current.Cache.Add(CacheKey, _
                                                                     stringWriter.ToString(), _
                                                                     Nothing, _
                                                                     Now().AddDays(timeOut), _
                                                                     System.Web.Caching.Cache.NoSlidingExpiration, _
                                                                     System.Web.Caching.CacheItemPriority.Low, _
                                                                     Nothing)
                        End If
                    Else
                        ' Replaced with the same expiration that Add gives.
                        System.Web.HttpContext.Current.Cache.Insert(CacheKey, _
                                                                    stringWriter.ToString(), _
                                                                    Nothing, _
                                                                    If(timeOut = -999, DateTime.MaxValue, Now().AddDays(timeOut)), _
                                                                    If(timeOut = -999, New TimeSpan(2, 0, 0, 0), System.Web.Caching.Cache.NoSlidingExpiration), _
                                                                    System.Web.Caching.CacheItemPriority.Low, _
                                                                    Nothing)
                    End If

                End Using

                ' Create _ViewStatePersistanceKey to store in ViewState for next 
                ' request which lets us create an ID to cache the view state to.
                Page.ClientScript.RegisterHiddenField("_ViewStatePersistanceKey", ViewStateKey)

                ViewState = Nothing
                ControlState = Nothing

            End If

        End Sub

        ''' <summary>
        ''' Define the cache key needed to store view state uniquely for
        ''' each client connection.
        ''' </summary>
        ''' <Remarks>
        ''' Using ViewStateKey generates a unique key for each
        ''' session needed to store uniquley to the cache for 
        ''' every user separately.
        ''' </Remarks>
        Public ReadOnly Property CacheKey() As String
            Get
                Return "ViewState-" & ViewStateKey
            End Get
        End Property

        ''' <summary>
        ''' Loads the view state from HttpRuntime.Cache.
        ''' </summary>
        ''' <Remarks>
        ''' I need to save to a page specific cache so that views stored in 
        ''' session across different windows don't get messed up. So the
        ''' view state is cross referenced with a unique view state key.
        ''' 
        ''' Notice page is an internal member of PageStatePersister. 
        ''' </Remarks>
        Public Overrides Sub Load()

            If System.Web.HttpContext.Current.Cache(CacheKey) IsNot Nothing Then

                Dim formatter As New LosFormatter()
                Dim state As Pair = TryCast(formatter.Deserialize(System.Web.HttpContext.Current.Cache(CacheKey).ToString), Pair)

                If state IsNot Nothing AndAlso _
                   TypeOf state Is Pair Then
                    ViewState = state.First
                    ControlState = state.Second
                Else
                    ViewState = state
                End If

            End If

        End Sub

        ''' <summary>
        ''' Helper method generates GUID values for ViewStateKey values.
        ''' </summary>
        ''' <remarks>
        ''' This is simply a helper to help distinguish what is going
        ''' on here and is not essential.
        ''' </remarks>
        Private Function GenerateGUID() As String
            Return Guid.NewGuid().ToString("B")
        End Function

    End Class
End Namespace
