using System;
using System.Threading;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// Counts the workers busy with a page. The crawl is done when none has been busy for longer
    /// than a worker waits for new work (Spider.ObtainWork: 5 s), since by then every worker has
    /// found the queue empty and stopped.
    /// </summary>
    public class Done
    {
        private static readonly TimeSpan Quiet = TimeSpan.FromSeconds(6);

        private int _active;
        private int _begun;

        public void Reset()
        {
            lock (this)
            {
                _active = 0;
                _begun = 0;
            }
        }

        public void WaitBegin()
        {
            lock (this)
            {
                if (_begun == 0)
                    Monitor.Wait(this, Quiet);
            }
        }

        public void WaitDone()
        {
            lock (this)
            {
                while (true)
                {
                    while (_active > 0)
                        Monitor.Wait(this);

                    int begun = _begun;
                    Monitor.Wait(this, Quiet);
                    if (_active <= 0 && begun == _begun)
                        return;
                }
            }
        }

        public void WorkerBegin()
        {
            lock (this)
            {
                _active++;
                _begun++;
                Monitor.PulseAll(this);
            }
        }

        public void WorkerEnd()
        {
            lock (this)
            {
                _active--;
                Monitor.PulseAll(this);
            }
        }
    }
}
