/*
 * Answers a keep-alive ping by writing the current date and time while the session holds. It sends
 * a 500 "error" reply instead when there is no session, or when a new session was created although
 * the request still carried a non-empty WebLinkSession cookie, which marks the earlier session as
 * timed out. Either reply is written only while the client is still connected.
 */
using System;
using System.Web;
using System.Web.SessionState;
using WebLinkCommon;
using Web.Util;

namespace WebLinkControls
{
    /// <summary>
    /// Answers session keep-alive requests and reports a failure when the session has timed out.
    /// </summary>
    internal class SessionKeepAliveHandler : DocumentDataHandler
    {
        protected override void ProcessRequest(HttpRequest Request, HttpResponse Response, HttpSessionState Session, HttpServerUtility Server)
        {
            if (Session != null)
            {
                // A new session by itself is not a failure, since a first visit also starts one;
                // only a new session plus the old cookie counts as a timeout.
                if (Session.IsNewSession)
                {
                    string strCookie = Request.Headers["Cookie"];
                    // The raw Cookie header is scanned first, and the parsed cookie must then also
                    // have a non-empty value.
                    if ((null != strCookie) && (strCookie.IndexOf("WebLinkSession") >= 0))
                    {
                        HttpCookie cookieWeblink = Request.Cookies["WebLinkSession"];
                        if (cookieWeblink != null)
                        {
                            string cookieId = cookieWeblink.Value;
                            if (!String.IsNullOrEmpty(cookieId))
                            {
                                SendFailure(Response, "Session timeout occurred.");
                                return;
                            }
                        }
                    }
                }
            }
            else
            {
                SendFailure(Response, "Session timeout occurred.");
                return;
            }

            SendSuccess(Response);
        }

        private void SendSuccess(HttpResponse Response)
        {
            if (Response.IsClientConnected)
            {
                Response.Clear();
                Response.Write(DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString());
                // Response.End ends the response here, so nothing else is written after the
                // timestamp.
                Response.End();
            }
        }

        private void SendFailure(HttpResponse Response, string errorMessage)
        {
            if (Response.IsClientConnected)
            {
                Response.Clear();
                Response.StatusCode = 500;
                Response.StatusDescription = "error";
                Response.Write("error: " + errorMessage);
                Response.End();
            }
        }
    }
}
