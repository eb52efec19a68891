namespace Sage.SCDTSServer
{
    using System;

    /// <summary>
    /// Access to the PAY resources (ResourcePAY.resx) : messages of the payment application errors.
    /// </summary>
    public class ResourcePAY
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal ResourcePAY()
        {
        }

        public static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    resourceMan = new global::System.Resources.ResourceManager("Sage.SCDTSServer.ResourcePAY", typeof(ResourcePAY).Assembly);
                }
                return resourceMan;
            }
        }
    }
}
