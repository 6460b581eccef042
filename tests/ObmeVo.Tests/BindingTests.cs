/*
 * Checks BindingHelper.CreateBinding, which turns protocol, transport and authentication choices
 * into a CustomBinding, then sends a Policy through a real WCF service over the basic HTTP binding
 * it builds. The theory table pairs each accepted combination with its expected URI scheme and
 * with whether a message-security element is present. A second test checks that invalid
 * combinations throw. The round-trip test opens a PolicyHost on a free loopback port and calls
 * GetPolicy through a ChannelFactory that uses the same binding and address.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.ServiceModel.Channels;
using ObmeVo;
using ObmeVo.Insurance;
using ObmeVo.Insurance.Policy;
using ObmeVo.Insurance.Policy.XSet;
using ObmeVoHost;
using Xunit;

public class BindingTests
{
    [Theory]
    [InlineData(DesiredBindingProtocol.WSHttp, DesiredBindingTransport.Https, DesiredBindingAuthentication.UserName, "https", true)]
    [InlineData(DesiredBindingProtocol.WSHttp, DesiredBindingTransport.Https, DesiredBindingAuthentication.Anonymous, "https", false)]
    [InlineData(DesiredBindingProtocol.WSHttp, DesiredBindingTransport.Http, DesiredBindingAuthentication.UserName, "http", true)]
    [InlineData(DesiredBindingProtocol.WSHttp, DesiredBindingTransport.Http, DesiredBindingAuthentication.Anonymous, "http", false)]
    [InlineData(DesiredBindingProtocol.BasicHttp, DesiredBindingTransport.Https, DesiredBindingAuthentication.UserName, "https", true)]
    [InlineData(DesiredBindingProtocol.BasicHttp, DesiredBindingTransport.Https, DesiredBindingAuthentication.Anonymous, "https", false)]
    [InlineData(DesiredBindingProtocol.BasicHttp, DesiredBindingTransport.Http, DesiredBindingAuthentication.Anonymous, "http", false)]
    public void CreateBindingPicksSchemeSecurityAndKeepAlive(DesiredBindingProtocol protocol, DesiredBindingTransport transport,
        DesiredBindingAuthentication authentication, string scheme, bool messageSecurity)
    {
        // The cast requires every accepted combination to come back as a CustomBinding, so the
        // test can search its element list.
        CustomBinding binding = (CustomBinding)BindingHelper.CreateBinding(transport, protocol, authentication, false);

        Assert.Equal(scheme, binding.Scheme);
        // Keep-alive is expected to be off for every row of the table.
        Assert.False(binding.Elements.Find<HttpTransportBindingElement>().KeepAliveEnabled);
        SecurityBindingElement security = binding.Elements.Find<SecurityBindingElement>();
        // Only UserName authentication adds message security, and when it is present the allowed
        // client clock skew must be 30 minutes.
        Assert.Equal(messageSecurity, security != null);
        if (security != null)
            Assert.Equal(TimeSpan.FromMinutes(30), security.LocalClientSettings.MaxClockSkew);
    }

    [Fact]
    public void CreateBindingRefusesUserNameOverPlainBasicHttpAndUnknownChoices()
    {
        // A user name sent over basic HTTP without transport encryption is refused with
        // InvalidOperationException.
        Assert.Throws<InvalidOperationException>(() => BindingHelper.CreateBinding(DesiredBindingTransport.Http,
            DesiredBindingProtocol.BasicHttp, DesiredBindingAuthentication.UserName, true));
        // 9 is not a defined protocol value, so it is reported as an argument error.
        Assert.Throws<ArgumentException>(() => BindingHelper.CreateBinding(DesiredBindingTransport.Http,
            (DesiredBindingProtocol)9, DesiredBindingAuthentication.Anonymous, true));
    }

    [Fact]
    public void GetPolicyTravelsOverBasicHttpBinding()
    {
        // Binding to port 0 lets the operating system pick a free port, and stopping the listener
        // releases that port for the service host.
        TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        Uri address = new Uri("http://127.0.0.1:" + port + "/Policies");
        Binding binding = BindingHelper.CreateBinding(DesiredBindingTransport.Http, DesiredBindingProtocol.BasicHttp,
            DesiredBindingAuthentication.Anonymous, false);
        XSetData data = new XSetData { NodeID = 1 };
        PolicyInfoRow info = new PolicyInfoRow();
        data.GetTable<PolicyInfoRow>().Add(info);
        Policy policy = new Policy(data, info.XSetID);
        policy.AddCoverage();
        policy.AddAdditionalInterest();
        PolicyHost standIn = new PolicyHost();
        standIn.Policies[42] = policy;

        ServiceHost host = standIn.Open(address, binding);
        ChannelFactory<IPolicies> factory = new ChannelFactory<IPolicies>(binding, new EndpointAddress(address));
        try
        {
            Policy received = factory.CreateChannel().GetPolicy(42);

            Assert.Single(received.GetCoverages());
            Assert.Single(received.GetAdditionalInterests());
            Assert.Empty(received.GetForms());
        }
        finally
        {
            // Abort is used instead of Close so that cleanup does not throw when the channel or
            // host has faulted after a failed call.
            factory.Abort();
            host.Abort();
        }
    }
}
