using System;
using System.Reflection;

namespace ixvarel
{
    /// <summary>
    /// The class Singleton provides sharable access to any single thread or
    /// resource safe object
    /// </summary>
    /// <exception cref="Exception">This exception thrown if there aren't
    /// default or private constructors</exception>
    public static class Singleton <T> where T : class
    {
        /// <summary>
        /// As interlocking operations are compiler and runtime dependent
        /// volatile keyword is placed to ensure that all threads see the
        /// same copy of the variable. This is a fast way of eliminating 
        /// any problem of cache coherency.
        /// </summary>
        private static volatile T m_instance;

        /// <summary>
        /// object reference used by lock
        /// </summary>
        private static object m_lock = new object();

        /// <summary>
        /// return instance of T. if T not exists then
        /// create new T
        /// </summary>
        public static T Instance
        {
            // Double-checked lock: the outer test skips locking once the instance exists, and the
            // inner test stops two threads that both passed the outer test from each building one.
            get
            {
                // Slightly slow but thread safe and at the same time there is
                // not need of explicit lock and unlock.
                if (m_instance == null)
                    lock (m_lock)
                        if (m_instance == null)
                        {
                            // Only a non-public parameterless constructor is taken; a type that
                            // has only a public constructor makes this throw.
                            ConstructorInfo ctorInfo =
                            typeof(T).GetConstructor(
                            BindingFlags.NonPublic | BindingFlags.Instance, null,
                            new Type[0], null);
                            if (ctorInfo != null)
                                m_instance = (T)ctorInfo.Invoke(null);
                            else
                                throw (new Exception(
                                   string.Format(
                                   "Can not create instance of type {0} " +
                                   "because of no appropriate constructors " +
                                   "have been found",
                                   typeof(T))
                                )
                            );
                        }

                return m_instance;
            }
        }
    }
}
