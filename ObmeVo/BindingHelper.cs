/*
 * Builds a WCF binding from three choices: the message protocol, HTTP or HTTPS transport, and
 * username or anonymous authentication. CreateBinding first maps transport and authentication to a
 * security mode. It then builds either a WSHttpBinding or a BasicHttpBinding with size limits
 * raised to Int32.MaxValue, wraps it in a CustomBinding, and raises the clock-skew tolerance on
 * any security element to 30 minutes. Last, it sets keep-alive on the HTTP transport element and
 * returns a CustomBinding built from those elements, while unknown enum values throw
 * ArgumentException.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Security;
using System.ServiceModel.Security.Tokens;

namespace ObmeVo
{
    /// <summary>
    /// Provides services for working with WCF bindings
    /// </summary>
    public class BindingHelper
    {
        /// <summary>
        /// Int32.MaxValue fits both the long-typed buffer and message sizes and the int-typed
        /// reader quotas, so this one value serves every size setting and effectively lifts the
        /// limits on received message size, strings and arrays.
        /// </summary>
        private const int MAX_CONTENT_LENGTH = Int32.MaxValue;

        /// <summary>
        /// Each call builds a new binding and shares no state with other calls. Example: WSHttp
        /// over Http with UserName gives SecurityMode.Message, a security element whose skew is
        /// raised to 30 minutes, and an HTTP transport whose KeepAliveEnabled equals useKeepAlive.
        /// </summary>
        public static Binding CreateBinding(DesiredBindingTransport transport, DesiredBindingProtocol protocol, 
            DesiredBindingAuthentication authentication, bool useKeepAlive)
        {
        // Every protocol case either assigns this or throws, so it is never null once the switch
        // ends and the keep-alive step can use it.
        Binding binding = null; // Return value

        switch (protocol)
        {
            case DesiredBindingProtocol.WSHttp:
            {
                // Each valid transport and authentication pair below overwrites this starting
                // value; it only gives the variable a definite value before the switch.
                SecurityMode securityMode = SecurityMode.TransportWithMessageCredential;

                // Determine security mode
                switch (transport)
                {
                    // Over HTTPS the transport carries the security, so UserName adds message
                    // credentials on top of it and Anonymous uses transport security alone.
                    case DesiredBindingTransport.Https:
                        switch (authentication)
                        {
                            case DesiredBindingAuthentication.UserName:
                                securityMode = SecurityMode.TransportWithMessageCredential;
                                break;
                            case DesiredBindingAuthentication.Anonymous:
                                securityMode = SecurityMode.Transport;
                                break;
                            default:
                                throw new ArgumentException("Invalid authentication mode: " + authentication.ToString());
                        }
                        break;
                    // Over plain HTTP, UserName maps to message-level security and Anonymous to no
                    // security at all.
                    case DesiredBindingTransport.Http:
                        switch (authentication)
                        {
                            case DesiredBindingAuthentication.UserName:
                                securityMode = SecurityMode.Message;
                                break;
                            case DesiredBindingAuthentication.Anonymous:
                                securityMode = SecurityMode.None;
                                break;
                            default:
                                throw new ArgumentException("Invalid authentication mode: " + authentication.ToString());
                        }
                        break;
                    default:
                        throw new ArgumentException("Invalid transport: " + transport.ToString());
                }

                // Create binding
                CustomBinding wsBinding = new CustomBinding(                                
                                new WSHttpBinding(securityMode)
                                {
                                    Security = 
                                    {
                                        Message = 
                                        {
                                            EstablishSecurityContext = false,
                                            ClientCredentialType = MessageCredentialType.UserName
                                        }
                                    },
                                    MaxBufferPoolSize = MAX_CONTENT_LENGTH,
                                    MaxReceivedMessageSize = MAX_CONTENT_LENGTH,
                                    ReaderQuotas = 
                                    {
                                        MaxStringContentLength = MAX_CONTENT_LENGTH,
                                        MaxArrayLength = MAX_CONTENT_LENGTH,
                                    }
                                });

                // Customize the custom binding to extend security binding element clockskew from 5 to 30
                SecurityBindingElement sbe = wsBinding.Elements.Find<SecurityBindingElement>();
                // The message settings above (no security context, UserName credentials) matter
                // only in modes that use message security. In Transport and None no
                // SecurityBindingElement is found, so this block is skipped.
                if (sbe != null)
                {
                    // Both the service-side and the client-side settings are raised, so the
                    // binding allows 30 minutes of clock difference at whichever end uses it;
                    // timestamps further off are still rejected.
                    sbe.LocalServiceSettings.MaxClockSkew = TimeSpan.FromMinutes(30);
                    sbe.LocalClientSettings.MaxClockSkew = TimeSpan.FromMinutes(30);

                    // When the protection token is a secure-conversation token, its bootstrap
                    // element has its own local settings. Without raising them too, the exchange
                    // that sets up the conversation would keep the default skew.
                    if (sbe is SymmetricSecurityBindingElement)
                    {
                        SecurityTokenParameters secConvTokenParms = ((SymmetricSecurityBindingElement)sbe).ProtectionTokenParameters;
                        if (secConvTokenParms is SecureConversationSecurityTokenParameters)
                        {
                            SecureConversationSecurityTokenParameters secConvSecurityTokenParms = secConvTokenParms as SecureConversationSecurityTokenParameters;
                            // sbe is reused for the bootstrap element, since the outer element has
                            // already been updated above.
                            sbe = secConvSecurityTokenParms.BootstrapSecurityBindingElement;

                            sbe.LocalServiceSettings.MaxClockSkew = TimeSpan.FromMinutes(30);
                            sbe.LocalClientSettings.MaxClockSkew = TimeSpan.FromMinutes(30);
                        }
                    }
                }                

                // The CustomBinding is kept rather than the WSHttpBinding, because the skew
                // changes were made on its elements.
                binding = wsBinding;
            }                
            break;
        // Takes the same steps as the WSHttp case with BasicHttpSecurityMode values: Https with
        // UserName gives TransportWithMessageCredential, Https with Anonymous Transport, Http with
        // UserName Message, and Http with Anonymous None. Beyond the mode, no message settings are
        // set here.
        case DesiredBindingProtocol.BasicHttp: 
            {
                BasicHttpSecurityMode securityMode = BasicHttpSecurityMode.TransportWithMessageCredential;

                // Determine security mode
                switch (transport)
                {
                    case DesiredBindingTransport.Https:
                        switch (authentication)
                        {
                            case DesiredBindingAuthentication.UserName:
                                securityMode = BasicHttpSecurityMode.TransportWithMessageCredential;
                                break;
                            case DesiredBindingAuthentication.Anonymous:
                                securityMode = BasicHttpSecurityMode.Transport;
                                break;
                            default:
                                throw new ArgumentException("Invalid authentication mode: " + authentication.ToString());
                        }
                        break;
                    case DesiredBindingTransport.Http:
                        switch (authentication)
                        {
                            case DesiredBindingAuthentication.UserName:
                                securityMode = BasicHttpSecurityMode.Message;
                                break;
                            case DesiredBindingAuthentication.Anonymous:
                                securityMode = BasicHttpSecurityMode.None;
                                break;
                            default:
                                throw new ArgumentException("Invalid authentication mode: " + authentication.ToString());
                        }
                        break;
                    default:
                        throw new ArgumentException("Invalid transport: " + transport.ToString());
                }                    

                // Create binding
                BasicHttpBinding baseBinding = new BasicHttpBinding(securityMode);        
                // These limits are set before wrapping, because the CustomBinding built next takes
                // its elements from this binding when it is constructed.
                baseBinding.MaxBufferPoolSize = MAX_CONTENT_LENGTH;
                baseBinding.MaxReceivedMessageSize = MAX_CONTENT_LENGTH;
                baseBinding.ReaderQuotas.MaxStringContentLength = MAX_CONTENT_LENGTH;
                baseBinding.ReaderQuotas.MaxArrayLength = MAX_CONTENT_LENGTH;
                CustomBinding cb = new CustomBinding(baseBinding);
                
                // Customize the custom binding to extend security binding element clockskew from 5 to 30
                SecurityBindingElement sbe = cb.Elements.Find<SecurityBindingElement>();
                // The skew handling matches the WSHttp case, including the bootstrap element of a
                // secure-conversation token.
                if (sbe != null)
                {
                    sbe.LocalServiceSettings.MaxClockSkew = TimeSpan.FromMinutes(30);
                    sbe.LocalClientSettings.MaxClockSkew = TimeSpan.FromMinutes(30);

                    if (sbe is SymmetricSecurityBindingElement)
                    {
                        SecurityTokenParameters secConvTokenParms = ((SymmetricSecurityBindingElement)sbe).ProtectionTokenParameters;
                        if (secConvTokenParms is SecureConversationSecurityTokenParameters)
                        {
                            SecureConversationSecurityTokenParameters secConvSecurityTokenParms = secConvTokenParms as SecureConversationSecurityTokenParameters;
                            sbe = secConvSecurityTokenParms.BootstrapSecurityBindingElement;

                            sbe.LocalServiceSettings.MaxClockSkew = TimeSpan.FromMinutes(30);
                            sbe.LocalClientSettings.MaxClockSkew = TimeSpan.FromMinutes(30);
                        }
                    }
                }                
                
                binding = cb;
            }                
            break;
        // Any protocol value other than WSHttp and BasicHttp ends here.
        default:
            throw new ArgumentException("Invalid protocol: " + protocol.ToString());
        }

        // Set KeepAlive
        BindingElementCollection elements = binding.CreateBindingElements();
        // HttpsTransportBindingElement derives from HttpTransportBindingElement, so this check
        // matches the transport element for both HTTP and HTTPS.
        foreach (BindingElement be in elements)
        {
            if (be is HttpTransportBindingElement)                
            {
                ((HttpTransportBindingElement)be).KeepAliveEnabled = useKeepAlive;
            }
        }
        // The result is built from the same collection whose transport element was just changed,
        // so the caller receives the keep-alive setting along with the earlier security changes.
        CustomBinding customBinding = new CustomBinding(elements);

        return customBinding;            
    }

}
}
