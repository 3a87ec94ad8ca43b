namespace Org.BouncyCastle.Cms
{
    using System.Collections;

    using Org.BouncyCastle.Asn1.Cms;

   /**
     * Interface to change default attribute set generation.
     */
    public interface CmsAttributeTableGenerator
    {
        /**
        * Generates attributes to be added to a signer info structure.
        * 
        * @param parameters parameters to use for the attributes
        * @return an AttributeTable containing the required attributes
        */
        AttributeTable GetAttributes(
            IDictionary parameters);
    }
}
