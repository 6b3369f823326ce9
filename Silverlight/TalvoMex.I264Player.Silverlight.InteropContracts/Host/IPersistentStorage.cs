/*
 * A provider hands out a key/value string store by name. Callers set, read and test keys in that
 * store, and call FlushToDisk to write the values out.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    /// <summary>
    /// 序列化方式来保存设置的容器
    /// </summary>
    public interface IPersistentStorage
    {
        void SetValue(string key, string value);

        string GetValue(string key);

        /// <summary>
        /// The no-throw counterpart of GetValue, as its name marks it.
        /// </summary>
        string GetValueNoThrow(string key);

        bool ContainsKey(string key);

        void FlushToDisk();
    }

    public interface IPersistentStorageProvider
    {
        /// <summary>
        /// 获得指定名字的Storage对象
        /// </summary>
        IPersistentStorage GetStorage(string storageName);
    }
}
