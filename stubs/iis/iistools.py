#!/usr/bin/env python3
# Stand-in for the IIS / Windows tools the IIS agent (LorviLinIISAgent library, IISAgentuninstaller uninstaller, IISAgentinstaller config window) runs:
# APPCMD.exe, iisreset, powershell (AD FS provider cmdlets), cscript (RD Gateway plug-in scripts), regsvr32,
# gacutil, iissetup.exe, regread and InetMgr.exe. One script, called by the name of the link that runs it
# (setup.sh makes the links where the code looks). Each call is appended to $windir/iis-commands.log.
# State: IIS sites/apps/filters/modules/pools, GAC and AD FS providers in $windir/system32/inetsrv/config/
# applicationHost.txt (one tab-separated record a line); the IIS manager's snap-in list in administration.config;
# RD Gateway plug-ins in Mono's registry (HKLM\SOFTWARE\Microsoft\Terminal Server Gateway\...).
import os, re, sys

WINDIR = os.environ.get("windir", "")
CONF = os.path.join(WINDIR, "system32", "inetsrv", "config")
STATE = os.path.join(CONF, "applicationHost.txt")
NL = "\r\n"
name = os.path.basename(sys.argv[0])
args = sys.argv[1:]


def log():
    with open(os.path.join(WINDIR, "iis-commands.log"), "a") as f:
        f.write(" ".join([name] + [('"%s"' % a if " " in a or a == "" else a) for a in args]) + "\n")


def load():
    if not os.path.exists(STATE):
        return []
    return [l.rstrip("\n").split("\t") for l in open(STATE) if l.strip()]


def save(recs):
    with open(STATE, "w") as f:
        f.writelines("\t".join(r) + "\n" for r in recs)


def out(text, rc=0):
    sys.stdout.write(text)
    sys.exit(rc)


def opt(prefix):
    for a in args:
        if a.lower().startswith(prefix.lower()):
            return a[len(prefix):]
    return None


def appname(n):
    return n if n.endswith("/") and n.count("/") == 1 else n.rstrip("/")


def appcmd():
    recs = load()
    verb, obj = (args + ["", ""])[:2]
    rest = args[2:]
    if verb == "list" and obj == "site":
        sites = [r for r in recs if r[0] == "SITE" and (not rest or r[1] == rest[0])]
        if rest and not sites:
            out('ERROR ( message:Cannot find SITE object with identifier "%s". )' % rest[0] + NL, 1)
        out("".join('SITE "%s" (id:%s,bindings:http/*:80:,state:Started)' % (r[1], r[2]) + NL for r in sites))
    if obj == "app":
        n = opt("/app.name:")
        if verb == "add":
            n = opt("/site.name:") + opt("/path:")
            recs = [r for r in recs if not (r[0] == "APP" and r[1] == n)] + [["APP", n, "DefaultAppPool", opt("/physicalPath:") or ""]]
            save(recs)
            out('APP object "%s" added' % n + NL)
        if verb == "delete":
            n = n or rest[0]
        hit = [r for r in recs if r[0] == "APP" and r[1] == appname(n)]
        if not hit:
            out('ERROR ( message:Cannot find APP object with identifier "%s". )' % n + NL, 1)
        if verb == "list":
            out('APP "%s" (applicationPool:%s)' % (hit[0][1], hit[0][2]) + NL)
        if verb == "set":
            hit[0][2] = opt("/applicationPool:")
            save(recs)
            out('APP object "%s" changed' % hit[0][1] + NL)
        if verb == "delete":
            save([r for r in recs if r not in hit])
            out('APP object "%s" deleted' % hit[0][1] + NL)
    if obj == "config" and opt("-section:") == "isapiFilters":
        site = rest[0]
        if verb == "set":
            change = [a for a in rest if a[:2] in ("/+", "/-")][0]
            fname = re.search(r"name='?([^',\]]+)", change).group(1)
            recs = [r for r in recs if not (r[0] == "FILTER" and r[1] == site and r[2] == fname)]
            if change.startswith("/+"):
                recs.append(["FILTER", site, fname, re.search(r"path='?([^'\]]*)", change).group(1)])
            save(recs)
            out('Applied configuration changes to section "system.webServer/isapiFilters" for "MACHINE/WEBROOT/APPHOST/%s"' % site + NL)
        filters = "".join('    <filter name="%s" path="%s" />' % (r[2], r[3]) + NL for r in recs if r[0] == "FILTER" and r[1] == site)
        out("<system.webServer>" + NL + "  <isapiFilters>" + NL + filters + "  </isapiFilters>" + NL + "</system.webServer>" + NL)
    if obj == "config" and opt("-section:") == "system.applicationHost/applicationPools":
        setting = [a for a in rest if a.startswith("/[name=")][0]
        pool = re.search(r"name='?([^'\]]+)", setting).group(1)
        value = setting.split(":", 1)[1]
        recs = [r for r in recs if not (r[0] == "POOLIDENTITY" and r[1] == pool)] + [["POOLIDENTITY", pool, value]]
        save(recs)
        out('Applied configuration changes to section "system.applicationHost/applicationPools" for "MACHINE/WEBROOT/APPHOST"' + NL)
    if obj == "module":
        if verb == "install":
            n = opt("/name:")
            save([r for r in recs if not (r[0] == "MODULE" and r[1] == n)] + [["MODULE", n, opt("/image:")]])
            out('GLOBAL MODULE object "%s" added' % n + NL + 'MODULE object "%s" added' % n + NL)
        mods = [r for r in recs if r[0] == "MODULE" and (not rest or r[1] == rest[0])]
        if verb == "uninstall":
            if not mods:
                out('ERROR ( message:Cannot find GLOBAL MODULE object with identifier "%s". )' % rest[0] + NL, 1)
            save([r for r in recs if r not in mods])
            out('GLOBAL MODULE object "%s" deleted' % rest[0] + NL)
        out("".join('MODULE "%s" ( native:%s )' % (r[1], r[2]) + NL for r in mods))
    out("ERROR ( message:Unknown command %s %s )" % (verb, obj) + NL, 1)


def powershell():
    text = " ".join(a for a in args if a != "-Command")
    recs = load()
    words = text.replace("\u2013", "-").split()
    pname = words[words.index("-Name") + 1].strip("'\"") if "-Name" in words else (words[1] if len(words) > 1 else "")
    prov = [r for r in recs if r[0] == "ADFSPROVIDER" and r[1] == pname]
    if "Unregister-AdfsAuthenticationProvider" in text:
        if not prov:
            out("Unregister-AdfsAuthenticationProvider : The authentication provider %s was not found." % pname + NL, 1)
        save([r for r in recs if r not in prov])
        out("The authentication provider %s was successfully unregistered from the policy store." % pname + NL)
    if "Register-AdfsAuthenticationProvider" in text:
        typename = args[args.index("-TypeName") + 1].strip("'")
        assembly = typename.split(",")[1].strip()
        if not [r for r in recs if r[0] == "GAC" and r[1] == assembly]:
            out("Register-AdfsAuthenticationProvider : Could not load file or assembly '%s'." % assembly + NL, 1)
        save(recs + [["ADFSPROVIDER", pname, typename]])
        out("The authentication provider %s was successfully registered with the policy store." % pname + NL +
            "The AD FS service must be restarted." + NL)
    if "Get-AdfsAuthenticationProvider" in text:
        if not prov:
            out("Get-AdfsAuthenticationProvider : An authentication provider named %s was not found." % pname + NL, 1)
        out(NL + "%-35s: %s" % ("Name", pname) + NL + "%-35s: %s" % ("AdminName", pname) + NL)
    out("powershell: unknown command %s" % text + NL, 1)


def gacutil():
    recs = load()
    if args[0] == "/i":
        if not os.path.isfile(args[1].replace("\\", "/")):
            out("Failure adding assembly to the cache: The system cannot find the file specified." + NL, 1)
        n = os.path.splitext(os.path.basename(args[1].replace("\\", "/")))[0]
        save([r for r in recs if not (r[0] == "GAC" and r[1] == n)] + [["GAC", n, args[1]]])
        out("Assembly successfully added to the cache" + NL)
    if args[0] == "/u":
        gone = [r for r in recs if r[0] == "GAC" and r[1] == args[1]]
        save([r for r in recs if r not in gone])
        out("Number of assemblies uninstalled = %d" % len(gone) + NL)
    out("gacutil: unknown option" + NL, 1)


def regkey(path):
    base = os.environ.get("MONO_REGISTRY_PATH")
    base = os.path.join(base, "LocalMachine") if base else "/etc/mono/registry/LocalMachine"
    return os.path.join(base, *path.lower().split("\\"))


RDG = "SOFTWARE\\Microsoft\\Terminal Server Gateway\\"


def cscript():
    script = os.path.basename(args[0].replace("\\", "/"))
    kind = {"SetAuthenticationPlugin.vbs": "Authentication plug-ins", "SetAuthorizationPlugin.vbs": "Authorization plug-ins"}[script]
    key = regkey(RDG + kind)
    os.makedirs(key, exist_ok=True)
    with open(os.path.join(key, "values.xml"), "w") as f:
        f.write('<values>\n<value name=""\ntype="string">%s</value>\n</values>\n' % args[1])
    out("%s successful" % script[:-4] + NL)


def regread():
    f = os.path.join(regkey(args[0]), "values.xml")
    if os.path.exists(f):
        text = open(f).read()
        mark = '<value name="%s"' % args[1]
        if mark in text:
            out(text.split(mark, 1)[1].split(">", 1)[1].split("</value>")[0])
    out(args[2] if len(args) > 2 else "")


def iissetup():
    f = os.path.join(CONF, "administration.config")
    lines = open(f).readlines() if os.path.exists(f) else ["<configuration>\n", "</configuration>\n"]
    lines = [l for l in lines if "LorviLinMMC" not in l]
    if "/uninstall" not in args:
        lines.insert(len(lines) - 1, '  <add name="LorviLinMMC" />\n')
    open(f, "w").writelines(lines)


log()
if name == "APPCMD.exe":
    appcmd()
elif name == "powershell":
    powershell()
elif name == "gacutil.exe":
    gacutil()
elif name == "cscript":
    cscript()
elif name == "regread":
    regread()
elif name == "iissetup.exe":
    iissetup()
elif name == "regsvr32":
    sys.exit(0 if os.path.isfile(args[-1].replace("\\", "/")) else 3)
elif name == "iisreset":
    out("Attempting stop..." + NL + "Internet services successfully stopped" + NL +
        "Attempting start..." + NL + "Internet services successfully restarted" + NL)
# InetMgr.exe: the call is recorded; there is no window to show.
