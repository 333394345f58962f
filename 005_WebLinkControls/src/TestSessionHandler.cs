/*
 * Answers a request with a JSON object that tells whether the repository session behind the
 * caller's web session is still connected.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.SessionState;
using WLConfigUtility;
using Obnevio.RepositoryAccess;
using WebLinkCommon;
using System.Web.Script.Serialization;

namespace WebLinkControls
{
    /// <summary>
    /// This handler tests whether the repository session is still connected and returns the result as JSON.
    /// </summary>
    internal class TestSessionHandler : DocumentDataHandler
    {
        protected override void ProcessRequest(HttpRequest Request, HttpResponse Response, HttpSessionState Session, HttpServerUtility Server)
        {
            string sessionID = HttpContext.Current.Session.SessionID;
            bool isValid = false;

            Dictionary<string, object> finalObject = new Dictionary<string, object>();

            try
            {
                // Any failure here, including getting the connection, ends in the catch and
                // reports DBValid as false.
                WLConnection c = WLConnectionManager.GetConnectionHelper(Session, Request, true);

                Session LFSession = c.Session;
                string RepoName = LFSession.Repository.Name;
                isValid = LFSession.IsConnected;

                finalObject.Add("SessionID", sessionID);
                finalObject.Add("DBValid", isValid);
            }
            catch (Exception)
            {
                // Clear drops a SessionID that was already added, so the Adds below cannot throw
                // on a duplicate key.
                finalObject.Clear();
                finalObject.Add("SessionID", sessionID);
                finalObject.Add("DBValid", false);
            }

            // send back JSON

            JavaScriptSerializer serializer = new JavaScriptSerializer();
            // Output such as {"SessionID":"abc","DBValid":true} is only written while the client
            // is still connected; End stops any further output.
            if (Response.IsClientConnected)
            {
                Response.Clear();
                Response.Write(serializer.Serialize(finalObject));
                Response.End();
            }
        }
    }
}
