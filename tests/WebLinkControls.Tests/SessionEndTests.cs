using System;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.WebStorage;
using Xunit;

namespace WebLinkControls.Tests
{
    // When an ASP.NET session ends, Global.asax's Session_End reports it to WLSession.SessionEnded,
    // which logs out the repository sessions of that web session and leaves the others connected.
    public class SessionEndTests
    {
        // A web session as WLConnectionManager.Connect leaves it once past the licence check: its
        // connection in the session's storage, marked active, listed in SessionIdsByRepository.
        private static Session LogIn(string sessionId)
        {
            var repoReg = new RepositoryRegistration(new Server("localhost"), "Sample");
            var session = new Session();
            session.LogIn("reader", "reader", repoReg);
            IStateServer storage = WebStorageUtil.GetWebStorage(sessionId);
            storage.GetPersistedObject<WLConnection>("WLConnection-weblink-sample").Value = new WLConnection(null, session, repoReg, sessionId, null) { VdirName = "WebLink" };
            storage.GetSet("KnownRepositories").Add("WebLink-Sample");
            WLSession.MarkSessionActivity(sessionId);
            WebStorageUtil.GetWebStorage(WebStorageUtil.GLOBAL_STORAGE_ID).GetSet("SessionIdsByRepository").Add(sessionId);
            return session;
        }

        [Fact]
        public void AnEndedSessionIsLoggedOutAndForgottenAndOthersStay()
        {
            string endedId = Guid.NewGuid().ToString("N"), otherId = Guid.NewGuid().ToString("N");
            Session ended = LogIn(endedId);
            Session other = LogIn(otherId);

            WLSession.SessionEnded(endedId);

            var sessionIds = WebStorageUtil.GetWebStorage(WebStorageUtil.GLOBAL_STORAGE_ID).GetSet("SessionIdsByRepository");
            Assert.False(ended.IsConnected);
            Assert.Null(WebStorageUtil.GetWebStorage(endedId).GetPersistedObject<WLConnection>("WLConnection-weblink-sample").Value);
            Assert.DoesNotContain(endedId, sessionIds);
            Assert.Equal(double.MaxValue, WLSession.GetSessionIdleTime(endedId));
            Assert.True(other.IsConnected);
            Assert.Contains(otherId, sessionIds);
            Assert.True(WLSession.GetSessionIdleTime(otherId) < 60);
        }
    }
}
