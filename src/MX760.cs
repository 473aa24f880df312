/*
 * Declares an internal Device subclass that adds only an empty parameterless constructor.
 */
namespace SIM
{
    internal class MX760 : Device
    {
        #region Device Methods

        /// <summary>
        /// The implicit base Device constructor still runs before this empty body.
        /// </summary>
        public MX760()
        {
        }

        #endregion
    }
}
