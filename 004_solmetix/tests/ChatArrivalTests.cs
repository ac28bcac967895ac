using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using solmetix.Sessions;
using Xunit;

namespace solmetix.Tests
{
    public class ChatArrivalTests
    {
        // The session's side of SessionCtrl: records what reaches OnReceiveChatData.
        class Listener : RealProxy
        {
            public string Chat;
            public Listener() : base(typeof(ISessionCtrlListener)) { }
            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                if (call.MethodName == nameof(ISessionCtrlListener.OnReceiveChatData))
                    Chat = (string)call.Args[0];
                return new ReturnMessage(null, null, 0, call.LogicalCallContext, call);
            }
        }

        // ChatTask and TabChat hold fields of WPF types and don't load here, so the chat tab's list
        // (ChatTask.OnReceiveChatData, TabChat.MoveChatMsgToList) can't be reached: this is the
        // message arriving through the session control and handed to its session.
        [Fact]
        public void ChatOfTheOtherSide_ReachesTheSession()
        {
            var listener = new Listener();
            var sessionCtrl = new SessionCtrl("0123456789ab", null, (ISessionCtrlListener)listener.GetTransparentProxy());

            sessionCtrl.OnHandleChatData("hello from the office");

            Assert.Equal("hello from the office", listener.Chat);
        }
    }
}
