/*
 * Base for writers that keep items of type T in a concurrent queue supplied by the subclass and
 * send them to a target one item or a batch at a time, reporting success as a bool.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace WelmeTia.Data.DataOps
{
    public abstract class AbstractDataWrite<T> : AbstractDataOps
    {
        protected abstract ConcurrentQueue<T> Queue { get; }

        /// <summary>
        /// 写一个路
        /// </summary>
        /// <param name="item">写入内容</param>
        protected abstract bool WriteToTarget(T item);
        /// <summary>
        /// 写多个路
        /// </summary>
        /// <param name="items">写入内容</param>
        protected abstract bool WriteToTarget(IEnumerable<T> items);

        protected AbstractDataWrite()
        {
        }
    }
}
