#!/usr/bin/python3
"""Stand-in for the web services the programs call: the GST providers' e-invoice and e-way bill
APIs (WEBTEL, WEP) and the ACL WhatsApp opt-in and push APIs. The programs reach it as their HTTP
proxy (http_proxy=http://127.0.0.1:PORT); https arrives as CONNECT and is answered with TLS under a
certificate for that host, signed by a local CA kept in DIR/ca.pem. Each request is appended to
DIR/requests.jsonl.  Usage: /usr/bin/python3 webstub.py PORT DIR"""
import base64, datetime, hashlib, io, itertools, json, math, os, ssl, subprocess, sys, threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlsplit

import qrcode
from reportlab.pdfgen import canvas

PORT, DIR = int(sys.argv[1]), sys.argv[2]
LOCK = threading.Lock()
IRNS, EWBS, FILES = {}, {}, {}
ACK_NO, EWB_NO = itertools.count(112610000000001), itertools.count(131000000001)


def openssl(*args):
    subprocess.run(['openssl', *args], check=True, capture_output=True)


def tls_context(host):
    """A server context with a certificate for host, made once and signed by the local CA."""
    cert = os.path.join(DIR, host + '.pem')
    if not os.path.exists(cert):
        ext = os.path.join(DIR, host + '.ext')
        with open(ext, 'w') as f:
            f.write('subjectAltName=DNS:%s\nextendedKeyUsage=serverAuth\n' % host)
        openssl('req', '-new', '-key', os.path.join(DIR, 'leaf.key'), '-subj', '/CN=' + host,
                '-out', cert + '.csr')
        openssl('x509', '-req', '-in', cert + '.csr', '-CA', os.path.join(DIR, 'ca.pem'),
                '-CAkey', os.path.join(DIR, 'ca.key'), '-CAcreateserial', '-days', '365',
                '-extfile', ext, '-out', cert)
    ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    ctx.load_cert_chain(cert, os.path.join(DIR, 'leaf.key'))
    return ctx


def find(node, key):
    """The first value under key (any case) anywhere in the JSON, depth first."""
    if isinstance(node, dict):
        for k, v in node.items():
            if k.lower() == key.lower():
                return v
        node = list(node.values())
    if isinstance(node, list):
        for v in node:
            found = find(v, key)
            if found is not None:
                return found
    return None


def iso_date(text):
    """dd/MM/yyyy, as the NIC schemas write dates, to yyyy-MM-dd."""
    return datetime.datetime.strptime(str(text).strip(), '%d/%m/%Y').strftime('%Y-%m-%d')


def now():
    return datetime.datetime.now().strftime('%Y-%m-%d %H:%M:%S')


def refuse(code, message):
    return {'IsSuccess': 'false', 'ErrorCode': code, 'ErrorMessage': message}


def qr_png_base64(text):
    out = io.BytesIO()
    qrcode.make(text).save(out, format='PNG')
    return base64.b64encode(out.getvalue()).decode()


def irn_reply(irn):
    rec = IRNS[irn]
    return {'IsSuccess': 'true', 'Irn': irn, 'AckNo': rec['AckNo'], 'AckDate': rec['AckDate'],
            'SignedQRCode': rec['SignedQRCode'], 'Gstin': rec['Gstin'], 'DocNo': rec['DocNo'],
            'DocDate': rec['DocDate'], 'ErrorMessage': '', 'ErrorCode': ''}


def generate_irn(body, headers, wep):
    gstin, docs = find(body, 'SellerDtls') or {}, find(body, 'DocDtls') or {}
    gstin, typ, no, dt = gstin.get('Gstin'), docs.get('Typ', 'INV'), docs.get('No'), docs.get('Dt')
    if not gstin:
        return refuse('2176', 'Supplier GSTIN is missing.')
    if not no or not dt:
        return refuse('2167', 'Document number or date is missing.')
    if wep and headers.get('gstin') != gstin:
        return refuse('2150', 'GSTIN in the header does not match the supplier GSTIN.')
    day = datetime.datetime.strptime(dt, '%d/%m/%Y')
    year = day.year if day.month >= 4 else day.year - 1
    irn = hashlib.sha256(('%s%d-%02d%s%s' % (gstin, year, (year + 1) % 100, typ, no)).encode()).hexdigest()
    if irn in IRNS and IRNS[irn]['CancelDate']:
        return refuse('2150', 'Duplicate IRN: %s was cancelled.' % irn)
    if irn not in IRNS:
        ack_no, ack_date = next(ACK_NO), now()
        qr = json.dumps({'SellerGstin': gstin, 'BuyerGstin': (find(body, 'BuyerDtls') or {}).get('Gstin'),
                         'DocNo': no, 'DocTyp': typ, 'DocDt': dt,
                         'TotInvVal': (find(body, 'ValDtls') or {}).get('TotInvVal'),
                         'ItemCnt': len(find(body, 'ItemList') or []), 'Irn': irn, 'IrnDt': ack_date})
        IRNS[irn] = {'AckNo': ack_no, 'AckDate': ack_date, 'SignedQRCode': qr_png_base64(qr),
                     'Gstin': gstin, 'DocNo': no, 'DocDate': iso_date(dt), 'CancelDate': None}
    return irn_reply(irn)


def unknown_irn(body):
    irn = find(body, 'Irn')
    return None if irn in IRNS else refuse('2154', 'IRN %s is not found.' % irn)


def cancel_irn(body):
    irn = find(body, 'Irn')
    refusal = unknown_irn(body)
    if refusal or IRNS[irn]['CancelDate']:
        return refusal or refuse('9999', 'IRN %s is already cancelled.' % irn)
    IRNS[irn]['CancelDate'] = now()
    return {'IsSuccess': 'true', 'Irn': irn, 'CancelDate': IRNS[irn]['CancelDate'], 'ErrorMessage': '', 'ErrorCode': ''}


def generate_ewb(body):
    doc = {k.lower(): v for k, v in (find_dict(body, 'docNo') or {}).items()}
    if not doc.get('fromgstin'):
        return refuse('201', 'Supplier GSTIN (fromGstin) is missing.')
    if not doc.get('docno') or not doc.get('docdate'):
        return refuse('202', 'Document number or date is missing.')
    no, today = next(EWB_NO), datetime.date.today()
    days = max(1, math.ceil(float(doc.get('transdistance') or 0) / 200))
    EWBS[str(no)] = dict(doc, ewbno=str(no), ewbdt=now(), cancel=None,
                         validupto=(today + datetime.timedelta(days=days - 1)).isoformat() + ' 23:59:00')
    rec = EWBS[str(no)]
    return {'IsSuccess': 'true', 'EwbNo': rec['ewbno'], 'EwbDt': rec['ewbdt'], 'ValidUpto': rec['validupto'],
            'DocNo': rec['docno'], 'DocDate': iso_date(rec['docdate']), 'ErrorMessage': '', 'ErrorCode': ''}


def find_dict(node, key):
    """The first object holding key (any case) anywhere in the JSON."""
    if isinstance(node, dict):
        if any(k.lower() == key.lower() for k in node):
            return node
        node = list(node.values())
    for v in node if isinstance(node, list) else []:
        found = find_dict(v, key)
        if found is not None:
            return found
    return None


def known_ewb(body):
    ewb = str(find(body, 'ewbNo'))
    if ewb not in EWBS:
        return None, refuse('312', 'E-way bill %s is not found.' % ewb)
    if EWBS[ewb]['cancel']:
        return None, refuse('312', 'E-way bill %s is already cancelled.' % ewb)
    return EWBS[ewb], None


def cancel_ewb(body):
    rec, refusal = known_ewb(body)
    if refusal:
        return refusal
    rec['cancel'] = now()
    return {'IsSuccess': 'true', 'EwbNo': rec['ewbno'], 'CancelDate': rec['cancel'], 'ErrorMessage': '', 'ErrorCode': ''}


def ewb_pdf(rec, detailed):
    out = io.BytesIO()
    page = canvas.Canvas(out)
    lines = ['E-Way Bill' + (' (detailed)' if detailed else ''), 'E-Way Bill No: ' + rec['ewbno'],
             'Generated: ' + rec['ewbdt'], 'Valid upto: ' + rec['validupto'],
             'From GSTIN: %s  To GSTIN: %s' % (rec.get('fromgstin'), rec.get('togstin')),
             'Document: %s dated %s' % (rec.get('docno'), rec.get('docdate')),
             'Vehicle: %s  Distance: %s km' % (rec.get('vehicleno'), rec.get('transdistance'))]
    if detailed:
        lines += ['Item: %s  HSN: %s  Qty: %s  Value: %s' % (i.get('productName'), i.get('hsnCode'),
                  i.get('quantity'), i.get('taxableAmount')) for i in rec.get('itemlist') or []]
    for n, line in enumerate(lines):
        page.drawString(50, 800 - 20 * n, line)
    page.save()
    return out.getvalue()


def print_ewb(body, host, path, as_file):
    rec, refusal = known_ewb(body)
    if refusal:
        return refusal
    detailed = 'detail' in path
    pdf = ewb_pdf(rec, detailed)
    if as_file:
        address = 'http://%s/%s/files/%s_%s.pdf' % (host, path.split('/')[1], rec['ewbno'], path.rsplit('/', 1)[1])
        FILES[address.lower()] = pdf
        return address
    return {'IsSuccess': 'true', 'EwbNo': rec['ewbno'], 'DocDate': iso_date(rec['docdate']),
            'PdfFileBase64': base64.b64encode(pdf).decode(), 'ErrorMessage': '', 'ErrorCode': ''}


def optin(body):
    stamp = str(int(datetime.datetime.now().timestamp() * 1000))
    for key in ('enterpriseId', 'token'):
        if not str(body.get(key) or '').strip():
            return {'success': False, 'timeStamp': stamp, 'status': '400', 'message': key + ' is missing.'}
    if not str(body.get('msisdn') or '').isdigit():
        return {'success': False, 'timeStamp': stamp, 'status': '400', 'message': 'msisdn is not a phone number.'}
    return {'success': True, 'timeStamp': stamp, 'status': '200', 'message': 'Opted in ' + body['msisdn']}


def push(body, headers):
    def fail(code, text):
        return {'responseId': '', 'success': False, 'description': [{'errorCode': code, 'errorDescription': text}]}
    if not headers.get('user') or not headers.get('pass'):
        return fail('401', 'user and pass headers are required.')
    messages = body.get('messages') or []
    if not messages:
        return fail('400', 'No messages.')
    for m in messages:
        text = json.dumps(m)
        if not str(m.get('to') or '').isdigit() or not m.get('sender'):
            return fail('400', 'to and sender are required.')
        if '<media url' in text or not ('"http://' in text or '"https://' in text):
            return fail('400', 'The message holds no media address.')
    rid = hashlib.sha1(('%s%s' % (datetime.datetime.now(), json.dumps(body))).encode()).hexdigest()
    return {'responseId': rid, 'success': True, 'description': [{'errorCode': '0', 'errorDescription': 'Accepted'}]}


def answer(method, host, path, headers, raw):
    lpath = path.lower()
    if method == 'GET':
        pdf = FILES.get(('http://%s%s' % (host, path)).lower())
        return (200, 'application/pdf', pdf) if pdf else (404, 'text/plain', b'not found')
    try:
        body = json.loads(raw or b'null')
    except ValueError:
        return 400, 'text/plain', b'body is not json'
    auth = bool(headers.get('authorization'))
    wep = host == 'api.wepgst.com'
    if wep and not (headers.get('ocp-apim-subscription-key') and headers.get('gstin')):
        reply = refuse('401', 'Ocp-Apim-Subscription-Key and GSTIN headers are required.')
    elif lpath.endswith(('/genirn2', '/generateirn')):
        reply = generate_irn(body, headers, wep)
    elif lpath.endswith(('/canirn', '/cancelirn')):
        reply = cancel_irn(body)
    elif lpath.endswith(('/geteinvoicebyirn', '/genewb', '/cancelewb')) and not auth:
        reply = refuse('401', 'Authorization header is required.')
    elif lpath.endswith('/geteinvoicebyirn'):
        reply = unknown_irn(body) or irn_reply(find(body, 'Irn'))
    elif lpath.endswith('/genewb'):
        reply = generate_ewb(body)
    elif lpath.endswith('/cancelewb'):
        reply = cancel_ewb(body)
    elif lpath.endswith(('/printewbdetail2', '/printewb2', '/printewbdetail', '/printewb')):
        reply = print_ewb(body, host, lpath, lpath.endswith('2'))
    elif lpath.endswith('/addoptinpost'):
        reply = optin(body)
    elif lpath.endswith('/wa/messages'):
        reply = push(body, headers)
    else:
        return 404, 'text/plain', b'not found'
    return 200, 'application/json', json.dumps(reply, separators=(',', ':')).encode()


class Handler(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'
    tunnel_host = None

    def do_CONNECT(self):
        self.tunnel_host = self.path.split(':')[0].lower()
        self.send_response(200, 'Connection established')
        self.end_headers()
        self.connection = tls_context(self.tunnel_host).wrap_socket(self.connection, server_side=True)
        self.rfile = self.connection.makefile('rb')
        self.wfile = self.connection.makefile('wb')

    def handle_request(self):
        parts = urlsplit(self.path)
        host = self.tunnel_host or (parts.hostname or '').lower()
        path = parts.path + ('?' + parts.query if parts.query else '')
        raw = self.rfile.read(int(self.headers.get('Content-Length') or 0))
        headers = {k.lower(): v.strip().strip('"') for k, v in self.headers.items()}
        with LOCK:
            with open(os.path.join(DIR, 'requests.jsonl'), 'a') as log:
                log.write(json.dumps({'method': self.command, 'url': ('https://' if self.tunnel_host else 'http://') + host + path,
                                      'headers': headers, 'body': raw.decode('utf-8', 'replace')}) + '\n')
            status, kind, data = answer(self.command, host, path, headers, raw)
        self.send_response(status)
        self.send_header('Content-Type', kind)
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)
        self.wfile.flush()

    do_GET = do_POST = handle_request

    def log_message(self, *args):
        pass


if __name__ == '__main__':
    os.makedirs(DIR, exist_ok=True)
    if not os.path.exists(os.path.join(DIR, 'ca.pem')):
        openssl('req', '-x509', '-newkey', 'rsa:2048', '-nodes', '-days', '3650', '-subj', '/CN=Web stand-in CA',
                '-keyout', os.path.join(DIR, 'ca.key'), '-out', os.path.join(DIR, 'ca.pem'))
        openssl('genrsa', '-out', os.path.join(DIR, 'leaf.key'), '2048')
    ThreadingHTTPServer(('127.0.0.1', PORT), Handler).serve_forever()
