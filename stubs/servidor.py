#!/usr/bin/env python3
"""Stand-in for the servers that SynoNor reaches, on 127.0.0.1:443 with TLS (see iniciar.sh):
- updates.example: the files under FOLDER/www/files, with Content-Length and Last-Modified on GET and
  HEAD: the download server's base, connection file, libraries and modules, and the update
  manifest version.xml with its package;
- api.ipify.org: GET / answers the public IP, the setting SYNONOR_IP_PUBLICA;
- api.soporte-remoto.example: the white-list service, which registers a passport of the setting
  SYNONOR_PASAPORTES (separated by commas) and refuses any other.
Each file is written when it is missing or its content differs, so that an unchanged file keeps
its date; version.xml is made for the package that is served, with the version of the setting
SYNONOR_VERSION.
Use: servidor.py FOLDER MODULE_EXE PACKAGE
"""
import datetime, hashlib, http.server, io, ipaddress, json, os, ssl, struct, sys, zipfile

BASE = ["datausr", "Formatos", "Imagenes", "mail", "Programa", "Salida", "Temp", "Util"]
LIBRERIAS = ["ADODCES.DLL", "ASYCFILT.DLL", "CMCTLES.DLL", "CMDLGES.DLL", "COMCAT.DLL", "COMCTL32.OCX",
             "COMDLG32.OCX", "FLXGDES.DLL", "MSADODC.OCX", "MSCC2ES.DLL", "MSCH2ES.DLL", "MSCHRT20.OCX",
             "MSCMCES.DLL", "MSCOMCT2.OCX", "MSCOMCTL.OCX", "MSFLXGRD.OCX", "MSHFGES.DLL", "MSHFLXGD.OCX",
             "MSMAPI32.OCX", "MSMASK32.OCX", "MSMPIES.DLL", "MSMSKES.DLL", "msstdfmt.dll", "msvbvm60.dll",
             "MSWINSCK.ocx", "OLEAUT32.DLL", "OLEPRO32.DLL", "STDFTES.DLL", "TABCTES.DLL", "tabctl32.ocx",
             "ubGrid.ocx", "urlmon.dll", "VB6ES.DLL", "VB6STKIT.DLL", "wininet.dll", "WINSKES.DLL"]
MODULOS = ["HVRcontab/HVRcontab.exe", "HVRsueldos/HVRsueldos.exe", "EVDELIAVentas/HVRpos.exe",
           "HVRaba/HVRaba.exe", "HVRstock/HVRstock.exe", "HVRdocumentos/HVRdocumentos.exe"]
CONEXION = "[Conexion]\r\nServidor=127.0.0.1\r\nBase=hvrsys\r\n"
ACTUALIZACIONES = "actualizaciones/versiones/original"
IP_PUBLICA = os.environ.get("SYNONOR_IP_PUBLICA", "203.0.113.45")
PASAPORTES = [p.strip().upper() for p in os.environ.get("SYNONOR_PASAPORTES", "AB123456").split(",")]


def pe(nombre, exportaciones):
    """A 32-bit DLL image whose one section holds the export table with the given names."""
    nombres = sorted(exportaciones)
    directorio = 40
    funciones = directorio + 40
    tabla = funciones + 4 * len(nombres)
    ordinales = tabla + 4 * len(nombres)
    textos = ordinales + 2 * len(nombres)
    cadenas = nombre.encode() + b"\0"
    rvas = []
    for n in nombres:
        rvas.append(0x1000 + textos + len(cadenas))
        cadenas += n.encode() + b"\0"
    datos = b"\xc3" * directorio
    datos += struct.pack("<IIHHIIIIIII", 0, 0, 0, 0, 0x1000 + textos, 1, len(nombres), len(nombres),
                         0x1000 + funciones, 0x1000 + tabla, 0x1000 + ordinales)
    datos += b"".join(struct.pack("<I", 0x1000) for _ in nombres)
    datos += b"".join(struct.pack("<I", r) for r in rvas)
    datos += b"".join(struct.pack("<H", i) for i in range(len(nombres)))
    datos += cadenas
    crudo = (len(datos) + 0x1ff) // 0x200 * 0x200
    cabecera = bytearray(0x200)
    cabecera[0:2] = b"MZ"
    struct.pack_into("<I", cabecera, 0x3c, 0x40)
    struct.pack_into("<4sHHIIIHH", cabecera, 0x40, b"PE\0\0", 0x14c, 1, 0, 0, 0, 224, 0x2102)
    opcional = struct.pack("<HBBIIIIIIIIIHHHHHHIIIIHHIIIIII", 0x10b, 6, 0, 0, crudo, 0, 0, 0x1000, 0x1000,
                           0x10000000, 0x1000, 0x200, 4, 0, 0, 0, 4, 0, 0,
                           0x1000 + (len(datos) + 0xfff) // 0x1000 * 0x1000, 0x200, 0, 2, 0x140,
                           0x100000, 0x1000, 0x100000, 0x1000, 0, 16)
    opcional += struct.pack("<II", 0x1000 + directorio, 40) + b"\0" * 8 * 15
    cabecera[0x58:0x58 + 224] = opcional
    struct.pack_into("<8sIIIIIIHHI", cabecera, 0x58 + 224, b".edata", len(datos), 0x1000, crudo, 0x200,
                     0, 0, 0, 0, 0x40000040)
    return bytes(cabecera) + datos.ljust(crudo, b"\0")


def preparar(carpeta, modulo, paquete):
    archivos = os.path.join(carpeta, "www", "files")
    def escribir(ruta, contenido):
        destino = os.path.join(archivos, ruta)
        if os.path.exists(destino):
            with open(destino, "rb") as f:
                if f.read() == contenido:
                    return
        os.makedirs(os.path.dirname(destino), exist_ok=True)
        with open(destino, "wb") as f:
            f.write(contenido)
    with open(modulo, "rb") as f:
        programa = f.read()
    for ruta in MODULOS:
        escribir(ruta, programa)
    for libreria in LIBRERIAS:
        ocx = libreria.lower().endswith(".ocx")
        escribir("Libreria/" + libreria, pe(libreria, ["DllRegisterServer", "DllUnregisterServer"] if ocx else []))
    escribir("datausr/SynoNor.dat", CONEXION.encode())
    zip = io.BytesIO()
    with zipfile.ZipFile(zip, "w") as z:
        for nombre in [n + "/" for n in BASE] + ["datausr/SynoNor.dat"]:
            z.writestr(zipfile.ZipInfo(nombre, (2024, 1, 1, 0, 0, 0)), CONEXION if nombre.endswith(".dat") else b"")
    escribir("HVRbase/hvrsys.zip", zip.getvalue())
    version = os.environ.get("SYNONOR_VERSION", "1.1.5.0")
    msi = "SynoNor-%s.msi" % version
    with open(paquete, "rb") as f:
        contenido = f.read()
    escribir(ACTUALIZACIONES + "/" + msi, contenido)
    escribir(ACTUALIZACIONES + "/version.xml", ('<?xml version="1.0" encoding="utf-8"?>\n<synonor version="%s" url="%s" sha256="%s"/>\n'
                                               % (version, msi, hashlib.sha256(contenido).hexdigest())).encode())


class Servidor(http.server.SimpleHTTPRequestHandler):
    def responder(self, estado, cuerpo, tipo):
        datos = cuerpo.encode("utf-8")
        self.send_response(estado)
        self.send_header("Content-Type", tipo)
        self.send_header("Content-Length", str(len(datos)))
        self.end_headers()
        if self.command != "HEAD":
            self.wfile.write(datos)

    def host(self):
        return (self.headers.get("Host") or "").split(":")[0]

    def do_GET(self):
        if self.host() == "api.ipify.org" and self.path == "/":
            return self.responder(200, IP_PUBLICA, "text/plain")
        if self.host() == "updates.example" and self.path.startswith("/files/"):
            return super().do_GET()
        self.responder(404, "No encontrado", "text/plain")

    def do_HEAD(self):
        if self.host() == "updates.example" and self.path.startswith("/files/"):
            return super().do_HEAD()
        self.responder(404, "", "text/plain")

    def do_POST(self):
        if self.host() != "api.soporte-remoto.example" or self.path != "/api/v1.0/soporte/lista-blanca":
            return self.responder(404, json.dumps({"ok": False, "code": "NO_ENCONTRADO", "message": "Dirección desconocida."}), "application/json")
        try:
            pasaporte = json.loads(self.rfile.read(int(self.headers.get("Content-Length", 0))))["pasaporte"]
        except (ValueError, KeyError, TypeError):
            return self.responder(400, json.dumps({"ok": False, "code": "SOLICITUD_INVALIDA", "message": "La solicitud no es válida."}), "application/json")
        if pasaporte not in PASAPORTES:
            return self.responder(403, json.dumps({"ok": False, "code": "PASAPORTE_NO_HABILITADO", "message": "El Pasaporte " + pasaporte + " no está habilitado para la lista blanca."}), "application/json")
        data = {"pasaporte": pasaporte, "ip_publica": IP_PUBLICA, "ip_rango": str(ipaddress.ip_network(IP_PUBLICA + "/24", strict=False)),
                "ip_srv_destino": "127.0.0.1", "estado": 0, "fecha_web": datetime.datetime.now().strftime("%Y-%m-%d %H:%M:%S")}
        self.responder(200, json.dumps({"ok": True, "data": data}), "application/json")


if __name__ == "__main__":
    carpeta = sys.argv[1]
    preparar(carpeta, sys.argv[2], sys.argv[3])
    contexto = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    contexto.load_cert_chain(os.path.join(carpeta, "servidor.pem"), os.path.join(carpeta, "servidor.key"))
    servidor = http.server.ThreadingHTTPServer(("127.0.0.1", 443), lambda *a: Servidor(*a, directory=os.path.join(carpeta, "www")))
    servidor.socket = contexto.wrap_socket(servidor.socket, server_side=True)
    servidor.serve_forever()
