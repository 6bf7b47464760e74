/*
 * Holds one string, set by the constructor and still publicly writable afterward.
 */
using AxCALNEZO;
namespace AxCALNEZO {
    public class __ftpneo_DirDataEvent {
        public string data;
        public __ftpneo_DirDataEvent(string data) {
            this.data = data;
        }
    }
}
