namespace ObmeVo
{
    /// <summary>
    /// Choices that BindingHelper.CreateBinding builds a binding from.
    /// </summary>
    public enum DesiredBindingTransport
    {
        Https,
        Http
    }

    public enum DesiredBindingProtocol
    {
        WSHttp,
        BasicHttp
    }

    public enum DesiredBindingAuthentication
    {
        UserName,
        Anonymous
    }
}
