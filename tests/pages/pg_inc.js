console.log('pg inc script');
