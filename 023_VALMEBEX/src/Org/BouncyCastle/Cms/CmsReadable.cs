namespace Org.BouncyCastle.Cms
{
    using Stream = System.IO.Stream;

    /**
     * General interface for an Object that generates stream based output from
     * its input.
     */
    public interface CmsReadable
    {
        /**
         * return a copy of the underlying stream in usable form.
         * <p>
         * Note: If the method returns null the underlying stream has been used
         * in the construction of the object implementing this interface, and
         * cannot be re-used.
         * </p>
         */
        Stream GetInputStream();
    }
}
