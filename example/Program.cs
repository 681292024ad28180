/*
 * Command-line front end that either runs TestExpose on a WSDL URL and service name, printing its
 * result or the code and message of a thrown WebSvcTesterException, or runs ConsumeWebServiceTest
 * on a client program and prints its integer result as a WebSvcTestConsumeErrors value; other
 * arguments print usage and return 1.
 */
using System;
using WebSvcTester;

/// <summary>
/// expose WSDL-URL service-name [gold] [user password domain]
/// consume client-program [gold]
/// </summary>
class Program
{
    static Int32 Main(String[] args)
    {
        if (args.Length > 2 && "expose" == args[0])
        {
            Boolean gold = args.Length > 3 && "gold" == args[3];
            // With gold, the credentials start one argument later, and all three must be present:
            // "expose url Calculator gold alice pw dom" has length 7, user is 4, and 7 > 6 enables
            // them.
            Int32 user = gold ? 4 : 3;
            Boolean auth = args.Length > user + 2;
            try
            {
                Console.WriteLine(new WebSvcTestExpose().TestExpose(args[1], args[2],
                    auth ? args[user] : "", auth ? args[user + 1] : "", auth ? args[user + 2] : "", gold));
            }
            catch (WebSvcTesterException e)
            {
                Console.WriteLine("{0}: {1}", e.code, e.message);
            }
            return 0;
        }
        if (args.Length > 1 && "consume" == args[0])
        {
            Int32 result = new ConsumeWebServiceTester().ConsumeWebServiceTest(args[1], args.Length > 2 && "gold" == args[2]);
            Console.WriteLine((WebSvcTestConsumeErrors)result);
            return 0;
        }
        Console.WriteLine("usage: expose WSDL-URL service-name [gold] [user password domain]\n       consume client-program [gold]");
        return 1;
    }
}
