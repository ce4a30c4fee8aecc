#!/usr/bin/env bash
# Démarre le programme sous Mono, pointé sur les serveurs de remplacement de stubs/ (licences,
# alerte SIRET, base adresse) qui écoutent sur 127.0.0.1:8771, 8772 et 8773 ; sur $DISPLAY s'il est
# défini, sinon sous Xvfb. Les serveurs s'arrêtent quand le programme se ferme. Les alertes SIRET
# reçues s'affichent ici et s'ajoutent au fichier $ALERTES_SIRET (par défaut dans le dossier temporaire).
set -eo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v xauth >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth >/dev/null
fi
dotnet build src/GenerateurXMLEDOFRENRODOR.vbproj -nologo -v q
dotnet build stubs/Stubs.vbproj -nologo -v q

alertes="${ALERTES_SIRET:-${TMPDIR:-/tmp}/renrodor-alertes-siret.log}"
mono stubs/bin/Debug/Stubs.exe 8771 8772 8773 "$alertes" &
pid_serveurs=$!
trap 'kill "$pid_serveurs" 2>/dev/null || true' EXIT
# Attend que la base adresse, démarrée en dernier, réponde (10 s au plus).
for _ in $(seq 50); do
    if ! kill -0 "$pid_serveurs" 2>/dev/null; then echo "Les serveurs de remplacement n'ont pas démarré." >&2; exit 1; fi
    (exec 3<>/dev/tcp/127.0.0.1/8773) 2>/dev/null && break
    sleep 0.2
done

export RENRODOR_SERVEUR_LICENCES=http://127.0.0.1:8771/
export RENRODOR_SERVEUR_ALERTE_SIRET=http://127.0.0.1:8772/alert-siret
export RENRODOR_BASE_ADRESSE=http://127.0.0.1:8773/geocodage/search
export MONO_IOMAP=all
if [ -n "$DISPLAY" ]; then
    mono src/bin/Debug/Generateur_XML_EDOF_RENRODOR.exe
else
    xvfb-run -a -s "-screen 0 1280x1024x24" mono src/bin/Debug/Generateur_XML_EDOF_RENRODOR.exe
fi
