/*
 * Exposes this library's version string and its change log as constant text through two static
 * accessors, so neither needs an instance.
 */
using System;


namespace CyvaLia
{
    public class About
    {
        private const string VERSION = "331";

        /// <summary>
        /// Change log with the newest entry first; entries are separated by newlines, with each
        /// note line indented by a tab.
        /// </summary>
        private const string WHATSNEW = "\n--- 331 ---\n\tMVON# Integration.\n--- 329 ---\n\tEnhanced error messaging/handling.\n\tCreateFlag for OpenSession.\n--- 321.2 ---\n\tAdded timeout feature. A timeout returns error code 81015.\n--- 321.1 ---\n\tFor error code 99996, include the Microsoft message\n--- 320 ---\n\tSupport .NET 3.5.\n\tOptionally pass a port in openSession.\n--- 319 ---\n\tEnhanced error handling.\n--- 317.4 ---\n\t1. Added Version and WhatsNew Functions.\n\t2. Fixed issue with uninitialized subroutine arguments. During call() an empty string will replace each null argument before processing is passed to SelvaTia.\n-------------\n";

        public static string Version()
        {
            return About.VERSION;
        }

        public static string WhatsNew()
        {
            return About.WHATSNEW;
        }
    }


}
