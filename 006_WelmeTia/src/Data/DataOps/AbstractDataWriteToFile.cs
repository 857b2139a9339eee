/*
 * Runs a background loop that collects queued items and saves them to files in batches. Write
 * enqueues items from any thread. About every three seconds the worker moves the whole queue into
 * a dictionary of lists keyed by URI, hands each list to the subclass's WriteBufferToFile, and
 * clears each list that was saved. The constructor calls Start, so the loop runs from construction
 * until ForceStop, or until Stop once nothing is left unwritten, and Start can launch it again
 * later. Errors inside a save pass go to RaiseOnErrorEvent and do not end the worker.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using WelmeTia.Utilities;

namespace WelmeTia.Data.DataOps
{
    /// <typeparam name="T">写入的各种item</typeparam>
    /// <typeparam name="TUri">文件路径</typeparam>
    /// <typeparam name="TBody">文件内容</typeparam>
    public abstract class AbstractDataWriteToFile<T, TUri, TBody>
        : AbstractDataWrite<T>
        where T : AbstractWriteItem<TUri, TBody>
    {
        #region Constants

        /// <summary>
        /// 当正常时，采集线程的睡眠时间
        /// </summary>
        protected const int SleepingTimeWhenNormal = 50;

        /// <summary>
        /// 当不正常时，采集线程的睡眠时间
        /// </summary>
        protected const int SleepingTimeWhenAbnormal = 1000;

        /// <summary>
        /// 保存数据到文件的间隔（毫秒）
        /// </summary>
        protected const int DataSavingInterval = 3000;

        #endregion

        #region Constructor

        /// <summary>
        /// Because the worker starts here, it runs as soon as an instance exists, and a later Start
        /// call returns true without launching a second worker.
        /// </summary>
        public AbstractDataWriteToFile()
        {
            //开始采集数据
            Start();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Time of the last save pass. A pass runs only after more than DataSavingInterval (3000
        /// ms) has passed since this time, so the first save comes about 3 s after construction.
        /// </summary>
        protected DateTime PreviousSavingDT = DateTime.Now;

        /// <summary>
        /// This buffer is filled and written only by the worker loop, and HasUnwrittenData reads
        /// it; it is not synchronized.
        /// </summary>
        protected Dictionary<TUri, List<T>> WritingBuffer { get; }
            = new Dictionary<TUri, List<T>>();

        /// <summary>
        /// 判断缓冲区是否为空，给保存数据到文件做依据
        /// </summary>
        /// <returns>缓冲区是否为空</returns>
        private bool IsWritingBufferEmpty()
        {
            bool b = true;

            foreach (var buffer in WritingBuffer)
            {
                // Null lists count as empty.
                if (buffer.Value == null) continue;

                if (buffer.Value.Count > 0) return false;
            }

            return b;
        }

        /// <summary>
        /// 线程会用的CancellationTokenSource
        /// </summary>
        protected CancellationTokenSource cancellationTokenSource = new CancellationTokenSource();

        #endregion

        #region Methods

        protected virtual bool IsRunning { get; set; }

        /// <summary>
        /// 线程每次都要执行的函数
        /// </summary>
        protected virtual void ThreadWorkFunction(CancellationToken cancellationToken)
        {
            //运行状态标志。false为正常运行，true为异常运行状态
            bool threadRunningFlag = false;

            // The loop checks IsRunning and the token once per pass of about 50 ms, so ForceStop
            // takes effect within one sleep plus any save in progress.
            while (IsRunning && !cancellationToken.IsCancellationRequested)
            {
                #region 把缓存中的数据写入文件中

                if ((DateTime.Now - PreviousSavingDT).TotalMilliseconds > DataSavingInterval)
                {
                    try
                    {
                        // The queue is drained only into an empty buffer, so lists left over from
                        // a failed write are retried before newer items are taken.
                        if (IsWritingBufferEmpty())
                        {
                            //缓存为空时，去Queue中取数据，填充到缓存中
                            while (!Queue.IsEmpty && IsRunning)
                            {
                                // Drains everything queued at this moment into per-URI lists in
                                // arrival order. Checking IsRunning lets ForceStop cut a long
                                // drain short and leave the rest in the queue.
                                if (Queue.TryDequeue(out T item) && item != null)
                                {
                                    if (!WritingBuffer.ContainsKey(item.URI))
                                    {
                                        WritingBuffer.Add(item.URI, new List<T>());
                                    }

                                    WritingBuffer[item.URI].Add(item);
                                }
                            }
                        }

                        foreach (var bufferItem in WritingBuffer)
                        {
                            if (bufferItem.Value != null && bufferItem.Value.Count > 0)
                            {
                                // The URI comes from the list's first item, which matches the key
                                // because items are grouped by URI when they are buffered.
                                if (WriteBufferToFile(bufferItem.Value[0].URI, bufferItem.Value))
                                {
                                    bufferItem.Value.Clear();
                                }
                                else
                                {
                                    // After a failed write the remaining lists stay untouched, and
                                    // the non-empty buffer makes the next pass retry them instead
                                    // of draining the queue.
                                    break;
                                }
                            }
                        }

                        // Removing the keys once every list is empty stops the dictionary from
                        // keeping paths that no longer have data.
                        if (IsWritingBufferEmpty()) WritingBuffer.Clear();
                    }
                    catch (Exception ex)
                    {
                        RaiseOnErrorEvent(ex, "");
                    }

                    // This is set after success, failure or exception alike, so a failing target
                    // is retried every 3 s and not on every 50 ms pass.
                    PreviousSavingDT = DateTime.Now;
                }

                #endregion

                //线程运行间歇
                Thread.Sleep(threadRunningFlag ? SleepingTimeWhenAbnormal : SleepingTimeWhenNormal);
            }
        }

        /// <summary>
        /// 把写缓存中的文件写入目标文件[需重写]
        /// </summary>
        /// <param name="uri">文件路径</param>
        /// <param name="items">写缓存</param>
        /// <returns>是否写入成功</returns>
        public abstract bool WriteBufferToFile(TUri uri, List<T> items);

        /// <summary>
        /// 清理所有Queue和写缓存的内容
        /// </summary>
        public abstract void CleanAll();

        public virtual void Write(T item)
        {
            // Null items are dropped. ConcurrentQueue lets producers enqueue while the worker
            // drains.
            if (item != null) Queue.Enqueue(item);
        }

        public virtual void ForceStop()
        {
            // Clearing IsRunning also interrupts a drain already in progress in the worker loop.
            IsRunning = false;
            try
            {
                // Start makes a fresh token for the next worker.
                cancellationTokenSource?.Cancel();
            }
            catch (Exception ex)
            {
                RaiseOnErrorEvent(ex, "");
            }
        }

        public virtual bool Stop()
        {
            // Refuses to stop while the queue or the write buffer still holds items.
            if (HasUnwrittenData) return false;

            ForceStop();

            return true;
        }
        public virtual bool Start()
        {
            // One worker at a time: the constructor has already started one.
            if (IsRunning) return true;
            try
            {
                IsRunning = true;
                // The source is replaced only after it has been cancelled. Otherwise the new
                // worker uses the existing source.
                if (cancellationTokenSource.IsCancellationRequested) cancellationTokenSource = new CancellationTokenSource();
                // The worker runs as a thread-pool task and Start does not wait for it. An
                // exception while scheduling resets IsRunning, so Start then returns false.
                Task.Run(() => ThreadWorkFunction(cancellationTokenSource.Token));
            }
            catch (Exception ex)
            {
                RaiseOnErrorEvent(ex, "");
                IsRunning = false;
            }

            return IsRunning;
        }
        public virtual bool HasUnwrittenData
        {
            get
            {
                // True while anything is queued or any buffered list still holds items. Stop uses
                // this to refuse to stop.
                return !Queue.IsEmpty || !IsWritingBufferEmpty();
            }
        }

        #endregion
    }
}
