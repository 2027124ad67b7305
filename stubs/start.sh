#!/usr/bin/env bash
# Starts the stand-ins in the background:
# - the USPS label service stand-in (USPSLabelServiceStub.vb) on 127.0.0.1:${USPS_STUB_PORT:-8089},
#   with a certificate for secure.shippingapis.com made here and trusted by Mono;
# - CUPS with its PDF printer "Label", in place of a label printer.
set -euo pipefail
cd "$(dirname "$0")"
PORT=${USPS_STUB_PORT:-8089}

dotnet build -nologo -v q -o bin/out USPSLabelServiceStub.vbproj
mkdir -p cert
if [ ! -f cert/stub.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj /CN=secure.shippingapis.com \
    -addext subjectAltName=DNS:secure.shippingapis.com -keyout cert/stub.key -out cert/stub.pem 2>/dev/null
  openssl pkcs12 -export -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 \
    -inkey cert/stub.key -in cert/stub.pem -out cert/stub.pfx
fi
# A certificate of an earlier checkout has the same subject hash and would hide this one.
rm -f ~/.config/.mono/new-certs/Trust/"$(openssl x509 -in cert/stub.pem -noout -subject_hash)".0
cert-sync --quiet --user cert/stub.pem

pkill -f USPSLabelServiceStub.exe && sleep 0.5 || true
nohup mono bin/out/USPSLabelServiceStub.exe "$PORT" cert/stub.pfx > stub.log 2>&1 &

pgrep -x cupsd > /dev/null || cupsd
for i in $(seq 50); do lpstat -r > /dev/null 2>&1 && break; sleep 0.2; done
lpadmin -p Label -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd

for i in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null && exit 0; sleep 0.2; done
echo "the USPS stand-in did not start: see stubs/stub.log" >&2
exit 1
